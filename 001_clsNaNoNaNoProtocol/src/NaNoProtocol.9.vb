Partial Public Class NaNoProtocol
    Implements _NaNoProtocol


    ' ** PER COMANDI SU MODEM

#Region " TEMPI "

#Region "TAUM"

    ''' <summary>
    ''' Queries the temperature unit. With "TCPIP" the command is wrapped in "C*SNG",
    ''' DeviceDestination and "*!" and received on a separate thread. Otherwise it is sent directly.
    ''' Returns "TAUM,&lt;n&gt;", or "" on a failed read, an unexpected reply or a failed
    ''' conversion.
    ''' </summary>
    Private Function cmdTAUM(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        ' ************************************************************************************
        ' Scopo : Esegui la query dell'unità di misura della temperatura
        ' 
        ' Chi la chiama : IMPOSTAZIONI / cmbTemperaturaChangeCommit - TEST / tmrTest_Tick - APPARECCHI / InizializzaDispositivo  
        '                 In Input : TAUM'
        ' Valori di ritorno : TAUM,<0=C,1=F> - TAUMKO
        ' Streaming : NO
        ' ************************************************************************************

        On Error GoTo Chiudi_Err
        ' Imposta la variabile 'Retorno' con la stringa di default che esprime errore
        Dim Retorno As String

        Dim i As Integer
        Dim j As Integer
        Dim sTEMP As String

        If CallingFormName = "TCPIP" Then
            TxMessage = ""
            Retorno = ""

            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<TAUM" & "*!"
            ' RxON must be True before the receiver thread starts, or the wait loop below ends at
            ' once.
            RxON = True
            WriteSerial(CallingFormName)
            Dim t1 As New System.Threading.Thread(AddressOf ricevi)
            t1.Start("*!" & vbCrLf)
            ' In this method the wait has no timeout. It ends only when RxON is set to False
            ' elsewhere. DoEvents runs every 200 ms, so other UI handlers can run while this
            ' command waits. TxMessage and RxMessage are shared fields, so a command started from
            ' such a handler writes into the same fields.
            Do While RxON
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            Loop
            If Not (ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf)) Then
                Return Retorno
            End If

            Dim sRET As String = RxMessage
            Dim s1 As String
            ' Here the tagged reply may appear anywhere in RxMessage. On the serial branch below
            ' it must start at position 1.
            If InStr(sRET, "C*SNG" & DeviceDestination & "TAUM:", vbBinaryCompare) > 0 Then 'RISPOSTA DAL MODEM
                ' InStr finds the first colon in the whole reply. It lands after the tag only if
                ' nothing earlier, DeviceDestination included, contains a colon.
                i = InStr(sRET, ":") ' cerchiamo il secondo :
                j = InStr(i + 1, sRET, vbCrLf)
                If j > 0 Then
                    ' Exactly five characters after the colon are taken. For example, "TAUM:00001"
                    ' gives "00001" and the result "TAUM,1". If CInt cannot convert the text,
                    ' control goes to Chiudi_Err and "" is returned.
                    sTEMP = Mid(sRET, i + 1, 5)
                    s1 = "TAUM," & CInt(sTEMP)
                Else
                    s1 = ""    ' comando andato in tilt
                End If
            Else
                s1 = ""    ' comando andato in tilt
            End If

            RxMessage = ""
            Return (s1)
        End If

        TxMessage = ""
        Retorno = ""

        TxMessage = CharUsedForComm & "<TAUM"
        WriteSerial(CallingFormName)
        If Not (ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf)) Then
            Return Retorno
        End If

        Dim sRET2 As String = RxMessage
        Dim s As String
        ' The serial reply must begin with "TAUM:" at position 1, or the result is "".
        If Mid(sRET2, 1, 5) = "TAUM:" Then
            i = InStr(sRET2, ":") ' cerchiamo il secondo :
            j = InStr(i + 1, sRET2, vbCrLf)
            If j > 0 Then
                sTEMP = Mid(sRET2, i + 1, 5)
                s = "TAUM," & CInt(sTEMP)
            Else
                s = ""    ' comando andato in tilt
            End If
        Else
            s = ""    ' comando andato in tilt
        End If

        RxMessage = ""
        Return (s)

Chiudi_Err:
        Return (Retorno)

    End Function

    ''' <summary>
    ''' Queries the temperature unit over the GSM modem. FromScheduling raises the ReadModemGSM
    ''' tries from 3 to 6 and resends until the echo is found or 6 attempts are used. Returns
    ''' "TAUM,&lt;n&gt;" or "".
    ''' </summary>
    Private Function cmdTAUMRemote(Optional ByVal FromScheduling As Boolean = False, Optional ByVal CallingFormName As String = "") As String

        ' ************************************************************************************
        ' Scopo : Esegui la query dell'unità di misura della temperatura
        ' 
        ' Chi la chiama : STRUMENTI / oldPRIMARIO - Comandi / cmdTAUMRemote_Click
        '                 In Input : TAUM'
        ' Valori di ritorno : TAUM,<0=C,1=F> - TAUMKO
        ' Streaming : NO
        ' ************************************************************************************

        On Error GoTo Chiudi_Err
        ' Imposta la variabile 'Retorno' con la stringa di default che esprime errore
        Dim Retorno As String

        Dim i As Integer
        Dim j As Integer
        Dim sTEMP As String


        Dim NUMERO_TENTATIVI As Integer
        If FromScheduling Then
            NUMERO_TENTATIVI = 6    ' estremo che copre i casi più difficili dei dataloggers
        Else
            NUMERO_TENTATIVI = 3
        End If

        ' The counter is declared above Reinvia, so GoTo Reinvia restarts the Do without resetting
        ' it. Failed reads and replies without the echo both count toward the same limit of 6.
        Dim NumeroDiTentativi As Long = 0
Reinvia:
        Do
            TxMessageOUT = ""
            Retorno = ""

            TxMessageOUT = CharUsedForComm & "<TAUM"
            WriteModemGSM(TxMessageOUT & vbCrLf, CallingFormName)
            If Not (ReadModemGSM(NUMERO_TENTATIVI, False, CallingFormName, 0, "*!" & vbCrLf)) Then
                If FromScheduling Then
                    NumeroDiTentativi = NumeroDiTentativi + 1
                    ' This limit of 6 is fixed and separate from NUMERO_TENTATIVI, which only sets
                    ' the tries passed to ReadModemGSM.
                    If NumeroDiTentativi >= 6 Then

                        Return Retorno
                    Else
                        RxMessageOUT = ""
                        GoTo Reinvia
                    End If

                Else
                    Return Retorno
                End If
            End If


            If FromScheduling Then
                If InStr(1, RxMessageOUT, CharUsedForComm & "<TAUM", vbBinaryCompare) > 0 Then
                    ' Keeps the text that starts at the echo's first character.
                    ' For example, an echo at position 4 drops the three characters before it.
                    ' Later lines see only this tail.
                    RxMessageOUT = Mid(RxMessageOUT, InStr(1, RxMessageOUT, CharUsedForComm & "<TAUM", vbBinaryCompare))
                    Exit Do
                Else
                    NumeroDiTentativi = NumeroDiTentativi + 1

                    ' After 6 replies without the echo the loop ends anyway. The parse below then
                    ' returns "" unless the reply starts with the echo.
                    If NumeroDiTentativi >= 6 Then

                        Exit Do
                    End If
                End If

            Else
                ' Outside scheduling, one command is sent and its reply is parsed as received,
                ' with no echo search and no resend.
                Exit Do

            End If

        Loop

        Dim sRET As String = RxMessageOUT
        Dim s As String
        ' Six characters means the reply must start with CharUsedForComm and "<TAUM", which can
        ' only match when CharUsedForComm is exactly one character (1 + 5).
        If Mid(sRET, 1, 6) = CharUsedForComm & "<TAUM" Then
            Const inizio_stringa_temperatura As Integer = 13
            ' The CR LF search starts at character 14, where the value field is expected to begin.
            j = InStr(inizio_stringa_temperatura + 1, sRET, vbCrLf)
            If j > 0 Then

                ' The value runs from character 14 to just before the next CR LF. With j = 17 this
                ' is Mid(sRET, 14, 3). With j = 14 it is empty, CInt fails and Chiudi_Err returns
                ' "".
                sTEMP = Mid(sRET, inizio_stringa_temperatura + 1, j - inizio_stringa_temperatura - 1)
                s = "TAUM," & CInt(sTEMP)

            Else
                s = ""    ' comando andato in tilt
            End If
        Else
            s = ""    ' comando andato in tilt
        End If

        RxMessageOUT = ""

        cmdTAUMRemote = s
        Exit Function

Chiudi_Err:
        cmdTAUMRemote = Retorno
        Exit Function

    End Function
    ''' <summary>
    ''' Writes the temperature unit over the serial link only, as a five-character field. Returns
    ''' TAUMWOK, TAUMWKO, or "" on a failed read.
    ''' </summary>
    Private Function cmdTAUMWOLD(ByVal intDurata As Integer, Optional ByVal CallingFormName As String = "") As String

        ' ************************************************************************************
        ' Scopo : Scrittura dell'unità di misura della temperatura
        ' 
        ' Chi la chiama : 
        '                 In Input : >TAUM',<*><Rilassamento in minuti><1><'>
        ' Valori di ritorno : TAUMWOK - TAUMWKO
        ' Streaming : NO
        ' ************************************************************************************


        On Error GoTo Chiudi_Err
        ' Imposta la variabile 'Retorno' con la stringa di default che esprime errore
        Dim Retorno As String

        TxMessage = ""
        Retorno = ""

        ' Right both pads and truncates to five characters: 7 gives "00007", 123456 gives "23456"
        ' and -3 gives "000-3".
        TxMessage = CharUsedForComm & ">" & "TAUM" & Right("00000" & CStr(intDurata), 5)
        WriteSerial(CallingFormName)
        If Not (ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf)) Then
            Return Retorno
        End If
        Dim sRET As String = RxMessage
        ' TAGSIZE 10 covers "TAUM:>*!" (8) plus CR LF (2). The full acknowledgement must start the
        ' reply, and anything else gives TAUMWKO.
        If Mid(sRET, 1, TAGSIZE) = "TAUM:>*!" & vbCrLf Then
            Retorno = "TAUMWOK"
        Else
            Retorno = "TAUMWKO"
        End If
        RxMessage = ""

' Normal flow also falls through this label, so Retorno is the single value returned on success
' and on error.
Chiudi_Err:
        cmdTAUMWOLD = Retorno
        Exit Function

    End Function

    ''' <summary>
    ''' Writes the temperature unit. The "TCPIP" branch uses the wrapped form and exits early. The
    ''' serial branch matches a fixed-length acknowledgement.
    ''' </summary>
    Private Function cmdTAUMW(ByVal intDurata As Integer, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        ' ************************************************************************************
        ' Scopo : Scrittura dell'unità di misura della temperatura
        ' 
        ' Chi la chiama : 
        '                 In Input : >TAUM',<*><Rilassamento in minuti><1><'>
        ' Valori di ritorno : TAUMWOK - TAUMWKO
        ' Streaming : NO
        ' ************************************************************************************


        On Error GoTo Chiudi_Err
        ' Imposta la variabile 'Retorno' con la stringa di default che esprime errore
        Dim Retorno As String

        If CallingFormName = "TCPIP" Then
            TxMessage = ""
            Retorno = ""

            ' PadLeft pads but never truncates: 7 gives "00007", but 123456 stays "123456", unlike
            ' the Right form on the serial branch.
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">" & "TAUM" & intDurata.ToString().PadLeft(5, "0"c) & "*!"
            RxON = True
            WriteSerial(CallingFormName)
            Dim t1 As New System.Threading.Thread(AddressOf ricevi)
            t1.Start("*!" & vbCrLf)
            Do While RxON
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            Loop
            If Not (ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf)) Then
                Return Retorno
            End If

            Dim sRET1 As String = RxMessage
            ' The acknowledgement is searched anywhere in the reply, and no trailing CR LF is
            ' required.
            If InStr(sRET1, "C*SNG" & DeviceDestination & "TAUM:>*!", vbBinaryCompare) > 0 Then
                cmdTAUMW = "TAUMWOK"
            Else
                cmdTAUMW = "TAUMWKO"
            End If
            RxMessage = ""
            Exit Function
        End If
        TxMessage = ""
        Retorno = ""

        TxMessage = CharUsedForComm & ">" & "TAUM" & Right("00000" & CStr(intDurata), 5)
        WriteSerial(CallingFormName)
        If Not (ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf)) Then
            Return Retorno
        End If
        Dim sRET As String = RxMessage
        If Mid(sRET, 1, TAGSIZE) = "TAUM:>*!" & vbCrLf Then
            Retorno = "TAUMWOK"
        Else
            Retorno = "TAUMWKO"
        End If
        RxMessage = ""

Chiudi_Err:
        cmdTAUMW = Retorno
        Exit Function

    End Function


    ''' <summary>
    ''' Sends the temperature unit over the GSM modem with 3 read tries and no resend loop. There is
    ''' no On Error handler, so a run-time error here reaches the caller instead of becoming "".
    ''' </summary>
    Private Function cmdTAUMWRemote(ByVal intDurata As Integer, Optional ByVal CallingFormName As String = "") As String

        ' ************************************************************************************
        ' Scopo : Scrittura dell'unità di misura della temperatura
        ' 
        ' Chi la chiama : 
        '                 In Input : >TAUM',<*><Rilassamento in minuti><1><'>
        ' Valori di ritorno : TAUMWOK - TAUMWKO
        ' Streaming : NO
        ' ************************************************************************************

        TxMessageOUT = ""
        Dim Retorno As String = ""


        TxMessageOUT = CharUsedForComm & ">" & "TAUM" & Right("00000" & CStr(intDurata), 5)
        WriteModemGSM(TxMessageOUT & vbCrLf, CallingFormName)
        If Not (ReadModemGSM(3, False, CallingFormName, 0, "*!" & vbCrLf)) Then
            Return Retorno
        End If

        Dim sRET As String = RxMessageOUT
        Dim s As String
        If Mid(sRET, 1, 6) = CharUsedForComm & ">TAUM" Then
            Dim i As Integer
            Dim j As Integer
            Dim sTEMP As String

            i = InStr(1, sRET, vbCrLf)
            ' The second CR LF is searched from i + 2 so the first is not found again. At least
            ' two CR LF must be present before any text is judged.
            j = InStr(i + 2, sRET, vbCrLf)
            If j > 0 Then

                sTEMP = Mid(sRET, i)    ' contiene anche i due caratteri CR LF e quant'altro non sia ricevuto in buffer
                ' "TAUM:Updated" maps to TAUMWOK and "BAD COMMAND" to TAUMWKO. Any other text
                ' gives "", which callers must handle separately from KO.
                If InStr(sRET, "TAUM:Updated", vbBinaryCompare) > 0 Then
                    s = "TAUMWOK"
                ElseIf InStr(sRET, "BAD COMMAND", vbBinaryCompare) > 0 Then
                    s = "TAUMWKO"
                Else
                    s = ""    ' comando andato in tilt
                End If
            Else
                s = ""    ' comando andato in tilt
            End If
        Else
            s = ""    ' comando andato in tilt
        End If

        RxMessageOUT = ""

        cmdTAUMWRemote = s

    End Function

#End Region

#Region "PRIM"

    ''' <summary>
    ''' Serial-only query of the primary measurement. It follows the same five-character parse as
    ''' cmdTAUM and returns "PRIM,&lt;n&gt;" or "".
    ''' </summary>
    Private Function cmdPRIMOLD(Optional ByVal CallingFormName As String = "") As String

        ' ************************************************************************************
        ' Scopo : Esegui la query della misura primaria
        ' 
        ' Chi la chiama : 
        '                 In Input : <PRIM
        ' Valori di ritorno : PRIM,<*><1=in preparazione,0=in attesa><1><>
        ' Streaming : SI
        ' ************************************************************************************


        On Error GoTo Chiudi_Err
        ' Imposta la variabile 'Retorno' con la stringa di default che esprime errore
        Dim Retorno As String

        Dim i As Integer
        Dim j As Integer
        Dim sTEMP As String

        TxMessage = ""
        Retorno = ""

        TxMessage = CharUsedForComm & "<PRIM"

        WriteSerial(CallingFormName)
        If Not (ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf)) Then
            Return Retorno
        End If

        Dim s As String
        Dim sRET As String = RxMessage

        If Mid(sRET, 1, 5) = "PRIM:" Then
            i = InStr(sRET, ":") ' cerchiamo il secondo :
            j = InStr(i + 1, sRET, vbCrLf)
            If j > 0 Then

                sTEMP = Mid(sRET, i + 1, 5)
                ' NOTA BENE : IL CAMPO MILLESIMI E' INFORMAZIONE TRONCATA IN QUANTO IRRILEVANTE
                s = "PRIM," & CInt(sTEMP)


            Else
                s = ""    ' comando andato in tilt
            End If
        Else
            s = ""    ' comando andato in tilt
        End If

        RxMessage = ""

        cmdPRIMOLD = s
        Exit Function

Chiudi_Err:
        cmdPRIMOLD = Retorno
        Exit Function
    End Function

    ''' <summary>
    ''' Queries the primary measurement, with the same "TCPIP" and serial branches and result rules
    ''' as cmdTAUM.
    ''' </summary>
    Private Function cmdPRIM(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        ' ************************************************************************************
        ' Scopo : Esegui la query della misura primaria
        ' 
        ' Chi la chiama : 
        '                 In Input : <PRIM
        ' Valori di ritorno : PRIM,<*><1=in preparazione,0=in attesa><1><>
        ' Streaming : SI
        ' ************************************************************************************


        On Error GoTo Chiudi_Err
        ' Imposta la variabile 'Retorno' con la stringa di default che esprime errore
        Dim Retorno As String

        Dim i As Integer
        Dim j As Integer
        Dim sTEMP As String


        If CallingFormName = "TCPIP" Then
            TxMessage = ""
            Retorno = ""

            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<PRIM" & "*!"
            RxON = True
            WriteSerial(CallingFormName)
            Dim t1 As New System.Threading.Thread(AddressOf ricevi)
            t1.Start("*!" & vbCrLf)
            Do While RxON
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            Loop
            If Not (ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf)) Then
                Return Retorno
            End If

            Dim sRET As String = RxMessage

            Dim s1 As String
            If InStr(sRET, "C*SNG" & DeviceDestination & "PRIM:", vbBinaryCompare) > 0 Then 'RISPOSTA DAL MODEM
                i = InStr(sRET, ":") ' cerchiamo il secondo :
                j = InStr(i + 1, sRET, vbCrLf)
                If j > 0 Then
                    sTEMP = Mid(sRET, i + 1, 5)
                    ' NOTA BENE : IL CAMPO MILLESIMI E' INFORMAZIONE TRONCATA IN QUANTO IRRILEVANTE
                    s1 = "PRIM," & CInt(sTEMP)

                Else
                    s1 = ""    ' comando andato in tilt
                End If
            Else
                s1 = ""    ' comando andato in tilt
            End If

            RxMessage = ""

            cmdPRIM = s1
            Return (s1)
        End If


        TxMessage = ""
        Retorno = ""

        TxMessage = CharUsedForComm & "<PRIM"

        WriteSerial(CallingFormName)
        If Not (ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf)) Then
            Return Retorno
        End If

        Dim s As String
        Dim sRET2 As String = RxMessage

        If Mid(sRET2, 1, 5) = "PRIM:" Then
            i = InStr(sRET2, ":") ' cerchiamo il secondo :
            j = InStr(i + 1, sRET2, vbCrLf)
            If j > 0 Then

                sTEMP = Mid(sRET2, i + 1, 5)
                ' NOTA BENE : IL CAMPO MILLESIMI E' INFORMAZIONE TRONCATA IN QUANTO IRRILEVANTE
                s = "PRIM," & CInt(sTEMP)


            Else
                s = ""    ' comando andato in tilt
            End If
        Else
            s = ""    ' comando andato in tilt
        End If

        RxMessage = ""


        Return (s)


Chiudi_Err:
        Return (Retorno)
    End Function

    ''' <summary>
    ''' GSM query of the primary measurement, with the same retry counting and echo handling as
    ''' cmdTAUMRemote.
    ''' </summary>
    Private Function cmdPRIMRemote(Optional ByVal FromScheduling As Boolean = False, Optional ByVal CallingFormName As String = "") As String

        ' ************************************************************************************
        ' Scopo : Esegui la query della misura primaria
        ' 
        ' Chi la chiama : STRUMENTI / oldPRIMARIO - Comandi / cmdPRIMRemote_Click
        '                 In Input : <PRIM
        ' Valori di ritorno : PRIM,<*><1=in preparazione,0=in attesa><1><>
        ' Streaming : SI
        ' ************************************************************************************


        On Error GoTo Chiudi_Err
        ' Imposta la variabile 'Retorno' con la stringa di default che esprime errore
        Dim Retorno As String

        Dim i As Integer
        Dim j As Integer
        Dim sTEMP As String

        Dim NUMERO_TENTATIVI As Integer
        If FromScheduling Then
            NUMERO_TENTATIVI = 6    ' estremo che copre i casi più difficili dei dataloggers
        Else
            NUMERO_TENTATIVI = 3
        End If

        Dim NumeroDiTentativi As Long = 0
Reinvia:
        Do
            TxMessageOUT = ""
            Retorno = ""

            TxMessageOUT = CharUsedForComm & "<PRIM"
            WriteModemGSM(TxMessageOUT & vbCrLf, CallingFormName)
            If Not (ReadModemGSM(NUMERO_TENTATIVI, False, CallingFormName, 0, "*!" & vbCrLf)) Then
                If FromScheduling Then
                    NumeroDiTentativi = NumeroDiTentativi + 1
                    If NumeroDiTentativi >= 6 Then

                        Return Retorno
                    Else
                        RxMessageOUT = ""
                        GoTo Reinvia
                    End If

                Else
                    Return Retorno
                End If
            End If


            If FromScheduling Then
                If InStr(1, RxMessageOUT, CharUsedForComm & "<PRIM", vbBinaryCompare) > 0 Then
                    RxMessageOUT = Mid(RxMessageOUT, InStr(1, RxMessageOUT, CharUsedForComm & "<PRIM", vbBinaryCompare))
                    Exit Do
                Else
                    NumeroDiTentativi = NumeroDiTentativi + 1

                    If NumeroDiTentativi >= 6 Then

                        Exit Do
                    End If
                End If
            Else
                Exit Do

            End If

        Loop

        Dim s As String
        Dim sRET As String = RxMessageOUT
        If Mid(sRET, 1, 6) = CharUsedForComm & "<PRIM" Then
            Const inizio_stringa_temperatura As Integer = 13
            ' The value field starts at character 14, as in cmdTAUMRemote.
            j = InStr(inizio_stringa_temperatura + 1, sRET, vbCrLf)
            If j > 0 Then

                sTEMP = Mid(sRET, inizio_stringa_temperatura + 1, j - inizio_stringa_temperatura - 1)
                ' NOTA BENE : IL CAMPO MILLESIMI E' INFORMAZIONE TRONCATA IN QUANTO IRRILEVANTE
                s = "PRIM," & CInt(sTEMP)

            Else
                s = ""    ' comando andato in tilt
            End If
        Else
            s = ""    ' comando andato in tilt
        End If

        RxMessageOUT = ""

        cmdPRIMRemote = s
        Exit Function

Chiudi_Err:
        cmdPRIMRemote = Retorno
        Exit Function
    End Function

    ''' <summary>
    ''' Serial-only write of the primary measurement. The acknowledgement must match "PRIM:&gt;*!"
    ''' with CR LF in the first TAGSIZE characters.
    ''' </summary>
    Private Function cmdPRIMWOLD(ByVal intDurata As Integer, Optional ByVal CallingFormName As String = "") As String

        ' ************************************************************************************
        ' Scopo : Scrittura della misura primaria
        ' 
        ' Chi la chiama : 
        '                 In Input : >PRIMD',<*><Rilassamento in minuti><1><'>
        ' Valori di ritorno : PRIMWOK - PRIMWKO
        ' Streaming : SI
        ' ************************************************************************************

        On Error GoTo Chiudi_Err
        ' Imposta la variabile 'Retorno' con la stringa di default che esprime errore
        Dim Retorno As String

        TxMessage = ""
        Retorno = ""

        TxMessage = CharUsedForComm & ">" & "PRIM" & Right("00000" & CStr(intDurata), 5)
        WriteSerial(CallingFormName)
        If Not (ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf)) Then
            Return Retorno
        End If

        Dim sRET As String = RxMessage
        If Mid(sRET, 1, TAGSIZE) = "PRIM:>*!" & vbCrLf Then
            Retorno = "PRIMWOK"
        Else
            Retorno = "PRIMWKO"
        End If
        RxMessage = ""

Chiudi_Err:
        cmdPRIMWOLD = Retorno
        Exit Function

    End Function

    ''' <summary>
    ''' Writes the primary measurement. The "TCPIP" branch pads with Right, so values above five
    ''' digits are truncated on both branches.
    ''' </summary>
    Private Function cmdPRIMW(ByVal intDurata As Integer, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        ' ************************************************************************************
        ' Scopo : Scrittura della misura primaria
        ' 
        ' Chi la chiama : 
        '                 In Input : >PRIMD',<*><Rilassamento in minuti><1><'>
        ' Valori di ritorno : PRIMWOK - PRIMWKO
        ' Streaming : SI
        ' ************************************************************************************

        On Error GoTo Chiudi_Err
        ' Imposta la variabile 'Retorno' con la stringa di default che esprime errore
        Dim Retorno As String

        If CallingFormName = "TCPIP" Then
            TxMessage = ""
            Retorno = ""

            ' Unlike cmdTAUMW, the wrapped form here pads with Right, so values keep at most five
            ' characters.
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">" & "PRIM" & Right("00000" & CStr(intDurata), 5) & "*!"
            RxON = True
            WriteSerial(CallingFormName)
            Dim t1 As New System.Threading.Thread(AddressOf ricevi)
            t1.Start("*!" & vbCrLf)
            Do While RxON
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            Loop
            If Not (ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf)) Then
                Return Retorno
            End If

            Dim sRET1 As String = RxMessage
            If InStr(sRET1, "C*SNG" & DeviceDestination & "PRIM:>*!", vbBinaryCompare) > 0 Then
                cmdPRIMW = "PRIMWOK"
            Else
                cmdPRIMW = "PRIMWKO"
            End If
            RxMessage = ""
            Exit Function
        End If

        TxMessage = ""
        Retorno = ""

        TxMessage = CharUsedForComm & ">" & "PRIM" & Right("00000" & CStr(intDurata), 5)
        WriteSerial(CallingFormName)
        If Not (ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf)) Then
            Return Retorno
        End If

        Dim sRET As String = RxMessage
        If Mid(sRET, 1, TAGSIZE) = "PRIM:>*!" & vbCrLf Then
            Retorno = "PRIMWOK"
        Else
            Retorno = "PRIMWKO"
        End If
        RxMessage = ""

Chiudi_Err:
        cmdPRIMW = Retorno
        Exit Function

    End Function


    ''' <summary>
    ''' Sends the primary measurement over the GSM modem with 3 read tries. There is no On Error
    ''' handler, so a run-time error reaches the caller. The result is PRIMWOK or "".
    ''' </summary>
    Private Function cmdPRIMWRemote(ByVal intDurata As Integer, Optional ByVal CallingFormName As String = "") As String

        ' ************************************************************************************
        ' Scopo : Scrittura della misura primaria
        ' 
        ' Chi la chiama : STRUMENTI / oldPRIMARIO - Comandi / cmdPRIMWRemote_Click
        '                 In Input : >PRIMD',<*><Rilassamento in minuti><1><'>
        ' Valori di ritorno : PRIMWOK - PRIMWKO
        ' Streaming : SI
        ' ************************************************************************************

        TxMessageOUT = ""
        Dim Retorno As String = ""


        TxMessageOUT = CharUsedForComm & ">" & "PRIM" & Right("00000" & CStr(intDurata), 5)
        WriteModemGSM(TxMessageOUT & vbCrLf, CallingFormName)
        If Not (ReadModemGSM(3, False, CallingFormName, 0, "*!" & vbCrLf)) Then
            Return Retorno
        End If

        Dim s As String
        Dim sRET As String = RxMessageOUT
        If Mid(sRET, 1, 6) = CharUsedForComm & ">PRIM" Then
            Dim i As Integer
            Dim j As Integer
            Dim sTEMP As String

            i = InStr(1, sRET, vbCrLf)
            j = InStr(i + 2, sRET, vbCrLf)
            If j > 0 Then

                sTEMP = Mid(sRET, i)    ' contiene anche i due caratteri CR LF e quant'altro non sia ricevuto in buffer
                ' Only "PRIM:Updated" is recognised. There is no KO mapping, so any other reply
                ' gives "".
                If InStr(sRET, "PRIM:Updated", vbBinaryCompare) > 0 Then
                    s = "PRIMWOK"
                Else
                    s = ""    ' comando andato in tilt
                End If
            Else
                s = ""    ' comando andato in tilt
            End If
        Else
            s = ""    ' comando andato in tilt
        End If

        RxMessageOUT = ""
        cmdPRIMWRemote = s

    End Function

#End Region

#Region "TAIM"

    ''' <summary>
    ''' Serial-only query of the integration time. Returns "TAIM,&lt;n&gt;" from the five characters
    ''' after the colon, or "".
    ''' </summary>
    Private Function cmdTAIMOLD(Optional ByVal CallingFormName As String = "") As String

        ' ************************************************************************************
        ' Scopo : Esegui la query del tempo di integrazione della misura istantanea
        ' 
        ' Chi la chiama : 
        '                 In Input : <TAIM
        ' Valori di ritorno : TAIM,<*><sec/10 in binary value>
        ' Streaming : SI
        ' ************************************************************************************

        On Error GoTo Chiudi_Err
        ' Imposta la variabile 'Retorno' con la stringa di default che esprime errore
        Dim Retorno As String


        Dim i As Integer
        Dim j As Integer
        Dim sTEMP As String

        TxMessage = ""
        Retorno = ""

        TxMessage = CharUsedForComm & "<TAIM"

        WriteSerial(CallingFormName)
        If Not (ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf)) Then
            Return Retorno
        End If

        Dim s As String
        Dim sRET As String = RxMessage

        If Mid(sRET, 1, 5) = "TAIM:" Then
            i = InStr(sRET, ":") ' cerchiamo il secondo :
            j = InStr(i + 1, sRET, vbCrLf)
            If j > 0 Then

                sTEMP = Mid(sRET, i + 1, 5)
                ' NOTA BENE : IL CAMPO MILLESIMI E' INFORMAZIONE TRONCATA IN QUANTO IRRILEVANTE
                s = "TAIM," & CInt(sTEMP)


            Else
                s = ""    ' comando andato in tilt
            End If
        Else
            s = ""    ' comando andato in tilt
        End If

        RxMessage = ""

        Return (s)

Chiudi_Err:
        Return (Retorno)
    End Function

    ''' <summary>
    ''' Queries the integration time, with the same "TCPIP" and serial branches as cmdTAUM.
    ''' </summary>
    Private Function cmdTAIM(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        ' ************************************************************************************
        ' Scopo : Esegui la query del tempo di integrazione della misura istantanea
        ' 
        ' Chi la chiama : 
        '                 In Input : <TAIM
        ' Valori di ritorno : TAIM,<*><sec/10 in binary value>
        ' Streaming : SI
        ' ************************************************************************************

        On Error GoTo Chiudi_Err
        ' Imposta la variabile 'Retorno' con la stringa di default che esprime errore
        Dim Retorno As String


        Dim i As Integer
        Dim j As Integer
        Dim sTEMP As String

        If CallingFormName = "TCPIP" Then
            TxMessage = ""
            Retorno = ""

            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<TAIM" & "*!"
            RxON = True
            WriteSerial(CallingFormName)
            Dim t1 As New System.Threading.Thread(AddressOf ricevi)
            t1.Start("*!" & vbCrLf)
            Do While RxON
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            Loop
            If Not (ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf)) Then
                Return Retorno
            End If

            Dim sRET As String = RxMessage

            Dim s1 As String
            If InStr(sRET, "C*SNG" & DeviceDestination & "TAIM:", vbBinaryCompare) > 0 Then 'RISPOSTA DAL MODEM
                i = InStr(sRET, ":") ' cerchiamo il secondo :
                j = InStr(i + 1, sRET, vbCrLf)
                If j > 0 Then
                    sTEMP = Mid(sRET, i + 1, 5)
                    ' NOTA BENE : IL CAMPO MILLESIMI E' INFORMAZIONE TRONCATA IN QUANTO IRRILEVANTE
                    s1 = "TAIM," & CInt(sTEMP)


                Else
                    s1 = ""    ' comando andato in tilt
                End If
            Else
                s1 = ""    ' comando andato in tilt
            End If

            RxMessage = ""

            Return (s1)
        End If

        TxMessage = ""
        Retorno = ""

        TxMessage = CharUsedForComm & "<TAIM"

        WriteSerial(CallingFormName)
        If Not (ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf)) Then
            Return Retorno
        End If

        Dim s As String
        Dim sRET2 As String = RxMessage

        If Mid(sRET2, 1, 5) = "TAIM:" Then
            i = InStr(sRET2, ":") ' cerchiamo il secondo :
            j = InStr(i + 1, sRET2, vbCrLf)
            If j > 0 Then

                sTEMP = Mid(sRET2, i + 1, 5)
                ' NOTA BENE : IL CAMPO MILLESIMI E' INFORMAZIONE TRONCATA IN QUANTO IRRILEVANTE
                s = "TAIM," & CInt(sTEMP)


            Else
                s = ""    ' comando andato in tilt
            End If
        Else
            s = ""    ' comando andato in tilt
        End If

        RxMessage = ""

        Return (s)

Chiudi_Err:
        Return (Retorno)
    End Function

    ''' <summary>
    ''' GSM query of the integration time, with the same retry counting and echo handling as
    ''' cmdTAUMRemote.
    ''' </summary>
    Private Function cmdTAIMRemote(Optional ByVal FromScheduling As Boolean = False, Optional ByVal CallingFormName As String = "") As String

        ' ************************************************************************************
        ' Scopo : Esegui la query del tempo di integrazione della misura istantanea
        ' 
        ' Chi la chiama : STRUMENTI / oldPRIMARIO - Comandi / cmdTAIMRemote_Click
        '                 In Input : TAIM'
        ' Valori di ritorno : TAIM,<*><sec/10 in binary value>
        ' Streaming : NO
        ' ************************************************************************************

        On Error GoTo Chiudi_Err
        ' Imposta la variabile 'Retorno' con la stringa di default che esprime errore
        Dim Retorno As String

        Dim i As Integer
        Dim j As Integer
        Dim sTEMP As String


        Dim NUMERO_TENTATIVI As Integer
        If FromScheduling Then
            NUMERO_TENTATIVI = 6    ' estremo che copre i casi più difficili dei dataloggers
        Else
            NUMERO_TENTATIVI = 3
        End If

        Dim NumeroDiTentativi As Long = 0
Reinvia:
        Do
            TxMessageOUT = ""
            Retorno = ""

            TxMessageOUT = CharUsedForComm & "<TAIM"
            WriteModemGSM(TxMessageOUT & vbCrLf, CallingFormName)
            If Not (ReadModemGSM(NUMERO_TENTATIVI, False, CallingFormName, 0, "*!" & vbCrLf)) Then
                If FromScheduling Then
                    NumeroDiTentativi = NumeroDiTentativi + 1
                    If NumeroDiTentativi >= 6 Then

                        Return Retorno
                    Else
                        RxMessageOUT = ""
                        GoTo Reinvia
                    End If

                Else
                    Return Retorno
                End If
            End If


            If FromScheduling Then
                If InStr(1, RxMessageOUT, CharUsedForComm & "<TAIM", vbBinaryCompare) > 0 Then
                    RxMessageOUT = Mid(RxMessageOUT, InStr(1, RxMessageOUT, CharUsedForComm & "<TAIM", vbBinaryCompare))
                    Exit Do
                Else
                    NumeroDiTentativi = NumeroDiTentativi + 1

                    If NumeroDiTentativi >= 6 Then

                        Exit Do
                    End If
                End If

            Else
                Exit Do

            End If

        Loop

        Dim sRET As String = RxMessageOUT
        Dim s As String
        If Mid(sRET, 1, 6) = CharUsedForComm & "<TAIM" Then
            Const inizio_stringa_temperatura As Integer = 13
            ' The value field starts at character 14, as in cmdTAUMRemote.
            j = InStr(inizio_stringa_temperatura + 1, sRET, vbCrLf)
            If j > 0 Then

                sTEMP = Mid(sRET, inizio_stringa_temperatura + 1, j - inizio_stringa_temperatura - 1)
                s = "TAIM," & CInt(sTEMP)

            Else
                s = ""    ' comando andato in tilt
            End If
        Else
            s = ""    ' comando andato in tilt
        End If

        RxMessageOUT = ""

        cmdTAIMRemote = s
        Exit Function

Chiudi_Err:
        cmdTAIMRemote = Retorno
        Exit Function

    End Function

    ''' <summary>
    ''' Serial-only write of the integration time. Returns TAIMWOK, TAIMWKO, or "" on a failed read.
    ''' </summary>
    Private Function cmdTAIMWOLD(ByVal intDurata As Integer, Optional ByVal CallingFormName As String = "") As String

        ' ************************************************************************************
        ' Scopo : Scrittura del tempo di integrazione della misura istantanea
        ' 
        ' Chi la chiama : 
        '                 In Input : >TAIM',<*><Rilassamento in minuti><1><'>
        ' Valori di ritorno : TAIMWOK - TAIMWKO
        ' Streaming : NO
        ' ************************************************************************************


        On Error GoTo Chiudi_Err
        ' Imposta la variabile 'Retorno' con la stringa di default che esprime errore
        Dim Retorno As String

        TxMessage = ""
        Retorno = ""

        ' Right pads and truncates to five characters, for example 35 gives "00035".
        TxMessage = CharUsedForComm & ">" & "TAIM" & Right("00000" & CStr(intDurata), 5)
        WriteSerial(CallingFormName)
        If Not (ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf)) Then
            Return Retorno
        End If
        Dim sRET As String = RxMessage
        If Mid(sRET, 1, TAGSIZE) = "TAIM:>*!" & vbCrLf Then
            Retorno = "TAIMWOK"
        Else
            Retorno = "TAIMWKO"
        End If
        RxMessage = ""

Chiudi_Err:
        cmdTAIMWOLD = Retorno
        Exit Function

    End Function
#End Region

#End Region


End Class
