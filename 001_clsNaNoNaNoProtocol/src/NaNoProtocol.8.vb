Imports System.Windows.Forms
Partial Public Class NaNoProtocol

    'Oggetto condiviso tra la lettura dalla porta Modem (OUT) e l'invio dei comandi sempre sulla porta Modem (OUT) relativo all'immobilizzatore (aiu) e panico(vrs)
    'In quanto solo uno di loro deve essere attivo manda in esecuzione rispettivamente "cmdAIURemote" o "cmdVRSRemote". Dopodiche verificano 
    'la risposta leggendola da "cmdLeggiModOUT" ed essendo solo uno dei due metodi attivo basta tenere una sola variabile
    Private Function cmdAIUWRemote(ByVal strImmobility As String, ByVal strUM As String, Optional ByVal CallingFormName As String = "") As String
        ' Sends the immobiliser and user-message texts through the modem. Returns 'AIUWOK' only if
        ' the reply starts with the echoed header, holds two CrLf and contains 'AIU:Updated'
        ' anywhere; otherwise it returns ''. There is no error handler, so a runtime error reaches
        ' the caller.
        TxMessageOUT = ""
        cmdAIUWRemote = ""

        TxMessageOUT = CharUsedForComm & ">AIU" & strImmobility & strUM
        ' On the modem path the CrLf is appended here. The serial commands put no terminator in
        ' TxMessage, and the relay commands add '*!' themselves.
        WriteModemGSM(TxMessageOUT & vbCrLf, CallingFormName)

        'ATTENZIONE: Visto che la risposta ad un comando per il Modem è più lunga della sua lunghezza va diviso in tre parti, ricevi*|/ COMANDO *|/ RISPOSTA
        If ReadModemGSM(3, False, CallingFormName, 0, "*!" & vbCrLf) = False Then
            Exit Function
        End If

        Dim k As Integer
        Dim ITemp As Integer
        Dim myresponse As String
        Dim myReturnString As String
        myresponse = RxMessageOUT
        'verifica dell'INTESTAZIONE della risposta
        If Mid(myresponse, 1, 5) = CharUsedForComm & ">AIU" Then
            'cerca primo CrLf per troncare eventuale eco del comando
            k = InStr(1, myresponse, vbCrLf)

            'cerca secondo CrLf per troncare eventuale eco del comando
            ITemp = InStr(k + 2, myresponse, vbCrLf)

            ' Fewer than two CrLf pairs leaves ITemp at 0, so a one-line reply is rejected before
            ' 'AIU:Updated' is searched.
            If ITemp > 0 Then
                'estrae la risposta 
                myReturnString = Mid(myresponse, k + 6)


                If InStr(myresponse, "AIU:Updated") > 0 Then
                    cmdAIUWRemote = "AIUWOK"
                Else
                    myReturnString = ""
                    cmdAIUWRemote = ""
                End If

            Else
                'se non ci siamo nemmeno con il secondo a capo il messaggio non va bene
                myReturnString = ""
                cmdAIUWRemote = ""
            End If
        Else
            'se non rispetta l'intestazione il messaggio non va bene
            myReturnString = ""
            cmdAIUWRemote = ""
        End If
        RxMessageOUT = ""
    End Function

    Private Function cmdASTOLD(Optional ByVal CallingFormName As String = "") As String
        On Error GoTo ErrorHandle
        TxMessage = ""
        cmdASTOLD = ""
        TxMessage = CharUsedForComm & "<AST"
        WriteSerial(CallingFormName)
        If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
            Exit Function
        End If
        Dim k As Integer
        Dim ITemp As Integer
        Dim myresponse As String
        Dim myReturnString As String
        myresponse = RxMessage
        'verifica dell'INTESTAZIONE della risposta
        If Mid(myresponse, 1, 4) = "AST:" Then
            'cerca primo due punti per troncare intestazione e utilizzare la parte successiva come risposta
            k = InStr(myresponse, ":")

            'cerca secondo CrLf per definire la dimensione della risposta
            ITemp = InStr(k + 1, myresponse, vbCrLf)

            If ITemp > 0 Then
                'estrae la risposta fino al secondo a capo
                myReturnString = Mid(myresponse, k + 1, 8)
                cmdASTOLD = "AST," & myReturnString

            Else
                'se non ci siamo nemmeno con il secondo a capo il messaggio non va bene
                myReturnString = ""
                cmdASTOLD = ""
            End If
        Else
            'se non rispetta l'intestazione il messaggio non va bene
            myReturnString = ""
            cmdASTOLD = ""
        End If
        RxMessage = ""
        Exit Function
ErrorHandle:
        '
    End Function
    Private Function cmdAST(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        'Questo comando serve a  LEGGERE lo stato delle funzioni principali del device remoto

        'PER IL COMANDO AST LE RISPOSTE SONO COSì COMPOSTE:
        '1° - 8° caratteri = piu vale la configurazione piu avanti sarà il numero (per esempio 00000093)
        'else
        'ATTENZIONE : DEVE ESSERE I RECORDS FULL SECONDO IMP43 NON IMP37
        '1° - 8° caratteri = piu vale la configurazione piu avanti sarà il numero (per esempio 00000093)

        On Error GoTo ErrorHandle
        ' CallingFormName also selects the transport: only the exact text 'TCPIP' takes the relay
        ' path, and any other value uses the direct serial framing.
        If CallingFormName = "TCPIP" Then

            TxMessage = ""
            cmdAST = ""
            ' Relay frame: 'C*SNG', the destination, the command, then '*!'. The reply is accepted
            ' only if it holds 'C*SNG' followed by the same DeviceDestination and 'AST:'.
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<AST" & "*!"
            RxON = True
            WriteSerial(CallingFormName)
            Dim myThread As New System.Threading.Thread(AddressOf ricevi)
            myThread.Start("*!" & vbCrLf)
            ' RxON is set True before the thread starts, so this loop cannot exit on a stale
            ' value. Nothing in this method clears it: the loop ends only when RxON turns False
            ' elsewhere. DoEvents keeps the form responsive while waiting, and ReadSerial must
            ' still succeed afterwards.
            Do While RxON
                Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            Loop
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            End If
            Dim k As Integer
            Dim ITemp As Integer
            Dim myresponse As String
            Dim myReturnString As String
            ' Over the relay, the header may sit anywhere in the reply, so it is searched with
            ' InStr instead of matched at position 1. k is the first colon in the whole reply, so
            ' the 8 characters taken are right only while nothing before 'AST:' contains a colon,
            ' DeviceDestination included.
            myresponse = RxMessage
            'verifica dell'INTESTAZIONE della risposta
            If InStr(myresponse, "C*SNG" & DeviceDestination & "AST:") > 0 Then
                'cerca primo due punti per troncare intestazione e utilizzare la parte successiva come risposta
                k = InStr(myresponse, ":")

                'cerca secondo CrLf per definire la dimensione della risposta
                ITemp = InStr(k + 1, myresponse, vbCrLf)

                If ITemp > 0 Then
                    'estrae la risposta fino al secondo a capo
                    myReturnString = Mid(myresponse, k + 1, 8)

                    ' Returns 'AST,' plus the 8 characters after the colon. For example,
                    ' 'AST:00000093*!' gives 'AST,00000093'. The presence check above only
                    ' requires a CrLf somewhere after the colon.
                    cmdAST = "AST," & myReturnString

                Else
                    'se non ci siamo nemmeno con il secondo a capo il messaggio non va bene
                    myReturnString = ""
                    cmdAST = ""
                End If
            Else
                'se non rispetta l'intestazione il messaggio non va bene
                myReturnString = ""
                cmdAST = ""
            End If
            RxMessage = ""
            Exit Function
        Else

            TxMessage = ""
            cmdAST = ""
            TxMessage = CharUsedForComm & "<AST"
            WriteSerial(CallingFormName)
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            End If
            Dim k As Integer
            Dim ITemp As Integer
            Dim myresponse As String
            Dim myReturnString As String
            myresponse = RxMessage
            'verifica dell'INTESTAZIONE della risposta
            If Mid(myresponse, 1, 4) = "AST:" Then
                'cerca primo due punti per troncare intestazione e utilizzare la parte successiva come risposta
                k = InStr(myresponse, ":")

                'cerca secondo CrLf per definire la dimensione della risposta
                ITemp = InStr(k + 1, myresponse, vbCrLf)

                If ITemp > 0 Then
                    'estrae la risposta fino al secondo a capo
                    myReturnString = Mid(myresponse, k + 1, 8)

                    cmdAST = "AST," & myReturnString

                Else
                    'se non ci siamo nemmeno con il secondo a capo il messaggio non va bene
                    myReturnString = ""
                    cmdAST = ""
                End If
            Else
                'se non rispetta l'intestazione il messaggio non va bene
                myReturnString = ""
                cmdAST = ""
            End If
            RxMessage = ""
            Exit Function
        End If

' Any runtime error lands here and returns the value assigned so far, which is '' in both
' branches. RxMessage is left as it was on this path.
ErrorHandle:
        '
    End Function
    Private Function cmdASTWOLD(ByVal strConfig As String, Optional ByVal CallingFormName As String = "") As String
        On Error GoTo ErrorHandle

        TxMessage = ""
        cmdASTWOLD = ""
        TxMessage = CharUsedForComm & ">AST" & strConfig
        WriteSerial(CallingFormName)
        If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
            Exit Function
        End If
        Dim myresponse As String
        myresponse = RxMessage
        'verifica dell'INTESTAZIONE della risposta
        If Mid(myresponse, 1, 9) = "AST:" & ">" & "*!" & vbCrLf Then

            ' The 9 characters are 'AST:>*!' plus CrLf, so the reply must begin with exactly this
            ' acknowledgement.
            cmdASTWOLD = "ASTWOK"
        Else
            cmdASTWOLD = "ASTWKO"
        End If
        RxMessage = ""
        Exit Function
ErrorHandle:
        '
    End Function
    ''' <summary>
    ''' Writes strConfig as the status configuration. Returns 'ASTWOK' on the exact acknowledgement
    ''' and 'ASTWKO' on any other reply. It returns '' when the read fails or a runtime error
    ''' occurs, so callers see three outcomes. Over TCPIP the acknowledgement may appear anywhere
    ''' and need not end with CrLf.
    ''' </summary>
    Private Function cmdASTW(ByVal strConfig As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        On Error GoTo ErrorHandle
        If CallingFormName = "TCPIP" Then

            TxMessage = ""
            cmdASTW = ""
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">AST" & strConfig & "*!"
            RxON = True
            WriteSerial(CallingFormName)
            Dim myThread As New System.Threading.Thread(AddressOf ricevi)
            myThread.Start("*!" & vbCrLf)
            Do While RxON
                Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            Loop
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            End If
            Dim myresponse As String
            myresponse = RxMessage
            'verifica dell'INTESTAZIONE della risposta
            If InStr(myresponse, "C*SNG" & DeviceDestination & "AST:" & ">" & "*!") > 0 Then

                cmdASTW = "ASTWOK"
            Else
                cmdASTW = "ASTWKO"
            End If
            RxMessage = ""
            Exit Function
        Else

            TxMessage = ""
            cmdASTW = ""
            TxMessage = CharUsedForComm & ">AST" & strConfig
            WriteSerial(CallingFormName)
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            End If
            Dim myresponse As String
            myresponse = RxMessage
            'verifica dell'INTESTAZIONE della risposta
            If Mid(myresponse, 1, 9) = "AST:" & ">" & "*!" & vbCrLf Then

                cmdASTW = "ASTWOK"
            Else
                cmdASTW = "ASTWKO"
            End If
            RxMessage = ""
            Exit Function
        End If
ErrorHandle:
        '
    End Function
    Private Function cmdVRSOLD(Optional ByVal CallingFormName As String = "") As String

        'PER IL COMANDO VRS LE RISPOSTE SONO COSì COMPOSTE:
        '1° - 40° caratteri = Immobilizer
        '41° - 80° caratteri = UM
        '81° - 120° caratteri = PANIC
        On Error GoTo ErrorHandle
        TxMessage = ""
        cmdVRSOLD = ""
        TxMessage = CharUsedForComm & "<VRS"
        WriteSerial(CallingFormName)
        If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
            Exit Function
        End If
        Dim k As Integer
        Dim ITemp As Integer
        Dim myresponse As String
        Dim myReturnString As String
        myresponse = RxMessage
        'verifica dell'INTESTAZIONE della risposta
        If Mid(myresponse, 1, 4) = "VRS:" Then
            'cerca primo due punti per troncare intestazione e utilizzare la parte successiva come risposta
            k = InStr(myresponse, ":")

            'cerca secondo CrLf per definire la dimensione della risposta
            ITemp = InStr(k + 1, myresponse, vbCrLf)

            If ITemp > 0 Then
                'estrae la risposta fino al secondo a capo
                myReturnString = Mid(myresponse, k + 1)
                ' Returns everything after the first colon unchanged, with no length cut.
                ' Splitting it into the three texts is left to the caller.
                cmdVRSOLD = "VRS," & myReturnString

            Else
                'se non ci siamo nemmeno con il secondo a capo il messaggio non va bene
                myReturnString = ""
                cmdVRSOLD = ""
            End If
        Else
            'se non rispetta l'intestazione il messaggio non va bene
            myReturnString = ""
            cmdVRSOLD = ""
        End If
        RxMessage = ""
        Exit Function
ErrorHandle:
        '
    End Function
    Private Function cmdVRS(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        'PER IL COMANDO VRS LE RISPOSTE SONO COSì COMPOSTE:
        '1° - 40° caratteri = Immobilizer
        '41° - 80° caratteri = UM
        '81° - 120° caratteri = PANIC

        On Error GoTo ErrorHandle
        If CallingFormName = "TCPIP" Then
            TxMessage = ""
            cmdVRS = ""
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<VRS" & "*!"
            RxON = True
            WriteSerial(CallingFormName)
            Dim myThread As New System.Threading.Thread(AddressOf ricevi)
            myThread.Start("*!" & vbCrLf)
            Do While RxON
                Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            Loop
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            End If
            Dim k As Integer
            Dim ITemp As Integer
            Dim myresponse As String
            Dim myReturnString As String
            myresponse = RxMessage
            'verifica dell'INTESTAZIONE della risposta
            If InStr(myresponse, "C*SNG" & DeviceDestination & "VRS:") > 0 Then
                'cerca primo due punti per troncare intestazione e utilizzare la parte successiva come risposta
                k = InStr(myresponse, ":")

                'cerca secondo CrLf per definire la dimensione della risposta
                ITemp = InStr(k + 1, myresponse, vbCrLf)

                If ITemp > 0 Then
                    'estrae la risposta fino al secondo a capo
                    myReturnString = Mid(myresponse, k + 1)
                    cmdVRS = "VRS," & myReturnString

                Else
                    'se non ci siamo nemmeno con il secondo a capo il messaggio non va bene
                    myReturnString = ""
                    cmdVRS = ""
                End If
            Else
                'se non rispetta l'intestazione il messaggio non va bene
                myReturnString = ""
                cmdVRS = ""
            End If
            RxMessage = ""
            Exit Function
        Else
            TxMessage = ""
            cmdVRS = ""
            TxMessage = CharUsedForComm & "<VRS"
            WriteSerial(CallingFormName)
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            End If
            Dim k As Integer
            Dim ITemp As Integer
            Dim myresponse As String
            Dim myReturnString As String
            myresponse = RxMessage
            'verifica dell'INTESTAZIONE della risposta
            If Mid(myresponse, 1, 4) = "VRS:" Then
                'cerca primo due punti per troncare intestazione e utilizzare la parte successiva come risposta
                k = InStr(myresponse, ":")

                'cerca secondo CrLf per definire la dimensione della risposta
                ITemp = InStr(k + 1, myresponse, vbCrLf)

                If ITemp > 0 Then
                    'estrae la risposta fino al secondo a capo
                    myReturnString = Mid(myresponse, k + 1)
                    cmdVRS = "VRS," & myReturnString

                Else
                    'se non ci siamo nemmeno con il secondo a capo il messaggio non va bene
                    myReturnString = ""
                    cmdVRS = ""
                End If
            Else
                'se non rispetta l'intestazione il messaggio non va bene
                myReturnString = ""
                cmdVRS = ""
            End If
            RxMessage = ""
            Exit Function
        End If

ErrorHandle:
        '
    End Function
    Private Function cmdVRSWOLD(ByVal strImmobility As String, ByVal strUM As String, ByVal strPanic As String, Optional ByVal CallingFormName As String = "") As String

        'PER IL COMANDO VRS LE RISPOSTE SONO COSì COMPOSTE:
        '1° - 40° caratteri = Immobilizer
        '41° - 80° caratteri = UM
        '81° - 120° caratteri = PANIC

        On Error GoTo ErrorHandle
        'lunghezza stringhe forzata a 160 caratteri
        Dim i As Long
        Dim stringa As String
        stringa = ""
        For i = 1 To 160
            stringa = stringa & Chr(0)
        Next i
        ' This path always pads with NUL, whatever the firmware; each field is still exactly 160
        ' characters.
        strImmobility = Left(Trim(strImmobility) & stringa, 160)
        strUM = Left(Trim(strUM) & stringa, 160)
        strPanic = Left(Trim(strPanic) & stringa, 160)
        TxMessage = ""
        cmdVRSWOLD = ""
        TxMessage = CharUsedForComm & ">VRS" & strImmobility & strUM & strPanic
        WriteSerial(CallingFormName)
        If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
            Exit Function
        End If
        Dim myresponse As String
        myresponse = RxMessage
        'verifica dell'INTESTAZIONE della risposta
        If Mid(myresponse, 1, 9) = "VRS:" & ">" & "*!" & vbCrLf Then

            cmdVRSWOLD = "VRSWOK"
        Else
            cmdVRSWOLD = "VRSWKO"
        End If
        RxMessage = ""
        Exit Function
ErrorHandle:
        '
    End Function
    Private Function cmdVRSW(ByVal strImmobility As String, ByVal strUM As String, ByVal strPanic As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        'PER IL COMANDO VRS LE RISPOSTE SONO COSì COMPOSTE:
        '1° - 40° caratteri = Immobilizer
        '41° - 80° caratteri = UM
        '81° - 120° caratteri = PANIC

        On Error GoTo ErrorHandle
        'lunghezza stringhe forzata a 160 caratteri
        Dim i As Long
        Dim stringa As String
        Dim I1 As Integer
        Dim I2 As Integer
        Dim I3 As Integer
        Dim Firmware As String = ""
        If CallingFormName = "TCPIP" Then 'La vera discriminante sta nel non chiamare cmdVERS
            ' Over TCPIP the pad is always tab and cmdVER is never called, so the firmware is not
            ' read on that path.
            stringa = ""
            For i = 1 To 160
                stringa = stringa & Chr(9)
            Next i
        Else
            cmdVRSW = ""
            If privDeviceFw = "" Then 'proviamo a leggerlo da bluetooth ma solo se è già stata fatta una cmdVER (questo perchè se è aperta la connessione non si deve andare a disturbare il traffico)
                Firmware = cmdVER(CommType, True, "", "")
            Else
                ' ' ->' is appended so that a stored version parses the same way as a cmdVER
                ' reply.
                Firmware = privDeviceFw & " ->"
            End If

            'ATTENZIONE! qui è difficile dirlo. Questo codice funziona solo se Firmware è passato lungo il percorso del BT (ComType = "")
            If Firmware <> "" Then
                'Format like 1.0.10 ->
                I1 = InStr(Firmware, ".")
                ' With no dot at all, parsing is skipped and the whole text goes on to CInt. With
                ' exactly one dot, the function returns '' without sending.
                If I1 > 0 Then
                    I2 = InStr(I1 + 1, Firmware, ".")
                    If I2 > 0 Then
                        I3 = InStr(I2 + 1, Firmware, " ->")
                        Firmware = Mid(Firmware, I2 + 1, (I3 - I2 - 1))
                        Firmware = Replace(Firmware, ".", "")
                    Else
                        Return ""
                    End If
                End If
            End If
            stringa = ""
            For i = 1 To 160
                ' CInt runs on every pass but gives the same result each time, so all 160 pad
                ' characters are equal: tab when the firmware number is at or above
                ' CnstIntFwNewVersion, NUL below it. If Firmware is still empty or still holds
                ' non-digits, CInt raises. The handler then returns the empty string set above,
                ' and nothing is sent.
                If CInt(Firmware) >= CnstIntFwNewVersion Then
                    stringa = stringa & Chr(9)
                Else
                    stringa = stringa & Chr(0)
                End If
            Next i
        End If


        ' Each text is trimmed, then padded or cut to exactly 160 characters. 'HELP' becomes
        ' 'HELP' plus 156 pad characters, and longer text loses its tail. The body after '>VRS' is
        ' therefore always 480 characters.
        strImmobility = Left(Trim(strImmobility) & stringa, 160)
        strUM = Left(Trim(strUM) & stringa, 160)
        strPanic = Left(Trim(strPanic) & stringa, 160)
        If CallingFormName = "TCPIP" Then

            TxMessage = ""
            cmdVRSW = ""
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">VRS" & strImmobility & strUM & strPanic & "*!"
            RxON = True
            WriteSerial(CallingFormName)
            Dim myThread As New System.Threading.Thread(AddressOf ricevi)
            myThread.Start("*!" & vbCrLf)
            Do While RxON
                Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            Loop
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            End If
            Dim myresponse As String
            myresponse = RxMessage
            'verifica dell'INTESTAZIONE della risposta
            If InStr(myresponse, "C*SNG" & DeviceDestination & "VRS:" & ">" & "*!") > 0 Then

                cmdVRSW = "VRSWOK"
            Else
                cmdVRSW = "VRSWKO"
            End If
            RxMessage = ""
            Exit Function
        Else
            TxMessage = ""
            cmdVRSW = ""
            TxMessage = CharUsedForComm & ">VRS" & strImmobility & strUM & strPanic
            WriteSerial(CallingFormName)
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            End If
            Dim myresponse As String
            myresponse = RxMessage
            'verifica dell'INTESTAZIONE della risposta
            If Mid(myresponse, 1, 9) = "VRS:" & ">" & "*!" & vbCrLf Then

                cmdVRSW = "VRSWOK"
            Else
                cmdVRSW = "VRSWKO"
            End If
            RxMessage = ""
            Exit Function
        End If

ErrorHandle:
        '
    End Function
    Private Function cmdPRUMOLD(Optional ByVal CallingFormName As String = "") As String
        On Error GoTo ErrorHandle

        TxMessage = ""
        cmdPRUMOLD = ""
        TxMessage = CharUsedForComm & "<PRUM"
        WriteSerial(CallingFormName)
        If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
            Exit Function
        End If
        Dim k As Integer
        Dim ITemp As Integer
        Dim myresponse As String
        Dim myReturnString As String
        myresponse = RxMessage
        'verifica dell'INTESTAZIONE della risposta
        If Mid(myresponse, 1, 5) = "PRUM:" Then
            'cerca primo due punti per troncare intestazione e utilizzare la parte successiva come risposta
            k = InStr(myresponse, ":")

            'cerca secondo CrLf per definire la dimensione della risposta
            ITemp = InStr(k + 1, myresponse, vbCrLf)

            If ITemp > 0 Then
                'estrae la risposta fino al secondo a capo
                myReturnString = Mid(myresponse, k + 1, 5)
                ' CInt drops leading zeros, so '00090' returns 'PRUM,90'. Non-numeric text makes
                ' CInt raise, and the handler returns ''.
                cmdPRUMOLD = "PRUM," & CInt(myReturnString)

            Else
                'se non ci siamo nemmeno con il secondo a capo il messaggio non va bene
                myReturnString = ""
                cmdPRUMOLD = ""
            End If
        Else
            'se non rispetta l'intestazione il messaggio non va bene
            myReturnString = ""
            cmdPRUMOLD = ""
        End If
        RxMessage = ""
        Exit Function
ErrorHandle:
        '
    End Function
    Private Function cmdPRUM(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        'PER IL COMANDO PRUM LE RISPOSTE SONO COSì COMPOSTE:
        '1° - 5° caratteri = intervallo di perdita in secondi
        'PER LA VERSIONE REMOTE

        On Error GoTo ErrorHandle
        If CallingFormName = "TCPIP" Then

            TxMessage = ""
            cmdPRUM = ""
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<PRUM" & "*!"
            RxON = True
            WriteSerial(CallingFormName)
            Dim myThread As New System.Threading.Thread(AddressOf ricevi)
            myThread.Start("*!" & vbCrLf)
            Do While RxON
                Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            Loop
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            End If
            Dim k As Integer
            Dim ITemp As Integer
            Dim myresponse As String
            Dim myReturnString As String
            myresponse = RxMessage
            'verifica dell'INTESTAZIONE della risposta
            If InStr(myresponse, "C*SNG" & DeviceDestination & "PRUM:") > 0 Then
                'cerca primo due punti per troncare intestazione e utilizzare la parte successiva come risposta
                k = InStr(myresponse, ":")

                'cerca secondo CrLf per definire la dimensione della risposta
                ITemp = InStr(k + 1, myresponse, vbCrLf)

                If ITemp > 0 Then
                    'estrae la risposta fino al secondo a capo
                    myReturnString = Mid(myresponse, k + 1, 5)
                    cmdPRUM = "PRUM," & CInt(myReturnString)

                Else
                    'se non ci siamo nemmeno con il secondo a capo il messaggio non va bene
                    myReturnString = ""
                    cmdPRUM = ""
                End If
            Else
                'se non rispetta l'intestazione il messaggio non va bene
                myReturnString = ""
                cmdPRUM = ""
            End If
            RxMessage = ""
            Exit Function
        Else
            TxMessage = ""
            cmdPRUM = ""
            TxMessage = CharUsedForComm & "<PRUM"
            WriteSerial(CallingFormName)
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            End If
            Dim k As Integer
            Dim ITemp As Integer
            Dim myresponse As String
            Dim myReturnString As String
            myresponse = RxMessage
            'verifica dell'INTESTAZIONE della risposta
            If Mid(myresponse, 1, 5) = "PRUM:" Then
                'cerca primo due punti per troncare intestazione e utilizzare la parte successiva come risposta
                k = InStr(myresponse, ":")

                'cerca secondo CrLf per definire la dimensione della risposta
                ITemp = InStr(k + 1, myresponse, vbCrLf)

                If ITemp > 0 Then
                    'estrae la risposta fino al secondo a capo
                    myReturnString = Mid(myresponse, k + 1, 5)
                    cmdPRUM = "PRUM," & CInt(myReturnString)

                Else
                    'se non ci siamo nemmeno con il secondo a capo il messaggio non va bene
                    myReturnString = ""
                    cmdPRUM = ""
                End If
            Else
                'se non rispetta l'intestazione il messaggio non va bene
                myReturnString = ""
                cmdPRUM = ""
            End If
            RxMessage = ""
            Exit Function
        End If

ErrorHandle:
        '
    End Function
    ''' <summary>
    ''' Reads the loss interval through the modem. Without FromScheduling it sends once, passes 3 to
    ''' ReadModemGSM and leaves after the first pass whatever the outcome. With FromScheduling it
    ''' passes 6 and resends up to six times, until a reply contains the echoed '&lt;PRUM'.
    ''' </summary>
    Private Function cmdPRUMRemote(Optional ByVal FromScheduling As Boolean = False, Optional ByVal CallingFormName As String = "") As String

        'PER IL COMANDO PRUM LE RISPOSTE SONO COSì COMPOSTE:
        '1° - 5° caratteri = intervallo di perdita in secondi
        On Error GoTo ErrorHandle
        Dim numtentativi As Long
        Dim temp1 As Integer
        Dim temp2 As Integer
        Dim temp3 As String
        Dim tentativi As Integer

        If FromScheduling = True Then
            tentativi = 6
        Else
            tentativi = 3
        End If

        numtentativi = 0
        ' The bound is 6 on both paths. Only the FromScheduling branches ever come back round.
        Do While numtentativi < 6
            TxMessageOUT = ""
            cmdPRUMRemote = ""
            TxMessageOUT = CharUsedForComm & "<PRUM"
            WriteModemGSM(TxMessageOUT & vbCrLf, CallingFormName)

            'ATTENZIONE: Visto che la risposta ad un comando per il Modem è più lunga della sua lunghezza va diviso in tre parti, ricevi*|/ COMANDO *|/ RISPOSTA
            If ReadModemGSM(tentativi, False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                If FromScheduling = True Then 'Per la Scheduling ho bisogno del PRUM verifico il numero di tentativi e poi esco
                    numtentativi = numtentativi + 1
                    If numtentativi >= 6 Then
                        Exit Function
                    Else
                        RxMessageOUT = ""
                        ' Jumps to Loop, so the command is sent again with a cleared receive
                        ' buffer.
                        GoTo SkipAddizionaloopPRUM
                    End If
                Else
                    Exit Function
                End If
            End If
            If FromScheduling = True Then 'Per la Scheduling ho bisogno del PRUM lo tiro fuori
                If InStr(1, RxMessageOUT, CharUsedForComm & "<PRUM") > 0 Then
                    ' Keeps the text starting at the beginning of the echo. The
                    ' header check below then runs on this shortened text.
                    RxMessageOUT = Mid(RxMessageOUT, InStr(1, RxMessageOUT, CharUsedForComm & "<PRUM"))
                    Exit Do
                Else
                    numtentativi = numtentativi + 1
                    If numtentativi >= 6 Then
                        Exit Do
                    End If
                End If
            Else
                Exit Do 'esce subito se non è cercato per la Scheduling
            End If
SkipAddizionaloopPRUM:
        Loop

        Dim myresponse As String
        myresponse = RxMessageOUT
        'verifica dell'INTESTAZIONE della risposta
        If Mid(myresponse, 1, 6) = CharUsedForComm & "<PRUM" Then
            'cerca primo due punti per troncare intestazione e utilizzare la parte successiva come risposta
            temp1 = 13
            'cerca secondo CrLf per definire la dimensione della risposta
            temp2 = InStr(temp1 + 1, myresponse, vbCrLf)
            If temp2 > 0 Then
                'estrae la risposta fino al secondo a capo
                temp3 = Mid(myresponse, temp1 + 1, temp2 - temp1 - 1)
                ' The value runs from character 14 to the next CrLf. With CrLf at 19, Mid(14, 5)
                ' gives five characters, and CInt('00090') gives 'PRUM,90'. A failed CInt ends in
                ' the handler with ''.
                cmdPRUMRemote = "PRUM," & CInt(temp3)

            Else
                'se non ci siamo nemmeno con il secondo a capo il messaggio non va bene
                cmdPRUMRemote = ""
            End If
        Else
            'se non rispetta l'intestazione il messaggio non va bene
            cmdPRUMRemote = ""
        End If
        RxMessageOUT = ""
        Exit Function
ErrorHandle:
        '
    End Function
    Private Function cmdPRUMWOLD(ByVal intDurata As Integer, Optional ByVal CallingFormName As String = "") As String
        On Error GoTo ErrorHandle

        TxMessage = ""
        cmdPRUMWOLD = ""

        ' Zero-pads to five digits: 90 becomes '00090'. Values over 99999 keep only their last
        ' five characters (123456 gives '23456'), and -5 gives '000-5'.
        TxMessage = CharUsedForComm & ">PRUM" & Right("00000" & intDurata, 5)
        WriteSerial(CallingFormName)
        If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
            Exit Function
        End If
        Dim myresponse As String
        myresponse = RxMessage
        'verifica dell'INTESTAZIONE della risposta
        If Mid(myresponse, 1, TAGSIZE) = "PRUM:" & ">" & "*!" & vbCrLf Then

            cmdPRUMWOLD = "PRUMWOK"
        Else
            cmdPRUMWOLD = "PRUMWKO"
        End If
        RxMessage = ""
        Exit Function
ErrorHandle:
        '
    End Function
    Private Function cmdPRUMW(ByVal intDurata As Integer, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        On Error GoTo ErrorHandle
        If CallingFormName = "TCPIP" Then
            TxMessage = ""
            cmdPRUMW = ""
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">PRUM" & Right("00000" & intDurata, 5) & "*!"
            RxON = True
            WriteSerial(CallingFormName)
            Dim myThread As New System.Threading.Thread(AddressOf ricevi)
            myThread.Start("*!" & vbCrLf)
            Do While RxON
                Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            Loop
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            End If
            Dim myresponse As String
            myresponse = RxMessage
            'verifica dell'INTESTAZIONE della risposta
            If InStr(myresponse, "C*SNG" & DeviceDestination & "PRUM:" & ">" & "*!") > 0 Then

                cmdPRUMW = "PRUMWOK"
            Else
                cmdPRUMW = "PRUMWKO"
            End If
            RxMessage = ""
            Exit Function
        Else
            TxMessage = ""
            cmdPRUMW = ""

            TxMessage = CharUsedForComm & ">PRUM" & Right("00000" & intDurata, 5)
            WriteSerial(CallingFormName)
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Exit Function
            End If
            Dim myresponse As String
            myresponse = RxMessage
            'verifica dell'INTESTAZIONE della risposta
            If Mid(myresponse, 1, TAGSIZE) = "PRUM:" & ">" & "*!" & vbCrLf Then

                cmdPRUMW = "PRUMWOK"
            Else
                cmdPRUMW = "PRUMWKO"
            End If
            RxMessage = ""
            Exit Function
        End If

ErrorHandle:
        '
    End Function
    Private Function cmdPRUMWRemote(ByVal intDurata As Integer, Optional ByVal CallingFormName As String = "") As String


        ' Returns 'PRUMWOK' only for a reply that starts with the echoed '>PRUM' header, holds two
        ' CrLf and contains 'PRUM:Updated'; otherwise it returns ''. There is no error handler, so
        ' runtime errors reach the caller.
        TxMessageOUT = ""
        cmdPRUMWRemote = ""

        TxMessageOUT = CharUsedForComm & ">PRUM" & Right("00000" & intDurata, 5)
        WriteModemGSM(TxMessageOUT & vbCrLf, CallingFormName)

        'ATTENZIONE: Visto che la risposta ad un comando per il Modem è più lunga della sua lunghezza va diviso in tre parti, ricevi*|/ COMANDO *|/ RISPOSTA
        If ReadModemGSM(3, False, CallingFormName, 0, "*!" & vbCrLf) = False Then
            Exit Function
        End If

        Dim k As Integer
        Dim ITemp As Integer
        Dim myresponse As String
        Dim myReturnString As String
        myresponse = RxMessageOUT
        'verifica dell'INTESTAZIONE della risposta
        If Mid(myresponse, 1, 6) = CharUsedForComm & ">PRUM" Then
            'cerca primo CrLf per troncare eventuale eco del comando
            k = InStr(1, myresponse, vbCrLf)

            'cerca secondo CrLf per troncare eventuale eco del comando
            ITemp = InStr(k + 2, myresponse, vbCrLf)

            If ITemp > 0 Then
                'estrae la risposta 
                myReturnString = Mid(myresponse, k)


                If InStr(myresponse, "PRUM:Updated") > 0 Then
                    cmdPRUMWRemote = "PRUMWOK"
                Else
                    cmdPRUMWRemote = ""
                End If

            Else
                'se non ci siamo nemmeno con il secondo a capo il messaggio non va bene
                myReturnString = ""
                cmdPRUMWRemote = ""
            End If
        Else
            'se non rispetta l'intestazione il messaggio non va bene
            myReturnString = ""
            cmdPRUMWRemote = ""
        End If
        RxMessageOUT = ""

    End Function
    Private Function cmdTAUMOLD(Optional ByVal CallingFormName As String = "") As String

        'PER IL COMANDO VRS LE RISPOSTE SONO COSì COMPOSTE:
        '1° - 40° caratteri = Immobilizer
        '41° - 80° caratteri = UM
        '81° - 120° caratteri = PANIC
        On Error GoTo ErrorHandle
        TxMessage = ""
        cmdTAUMOLD = ""
        TxMessage = CharUsedForComm & "<TAUM"
        WriteSerial(CallingFormName)
        If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
            Exit Function
        End If
        Dim k As Integer
        Dim ITemp As Integer
        Dim myresponse As String
        Dim myReturnString As String
        myresponse = RxMessage
        'verifica dell'INTESTAZIONE della risposta
        If Mid(myresponse, 1, 5) = "TAUM:" Then
            'cerca primo due punti per troncare intestazione e utilizzare la parte successiva come risposta
            k = InStr(myresponse, ":")

            'cerca secondo CrLf per definire la dimensione della risposta
            ITemp = InStr(k + 1, myresponse, vbCrLf)

            If ITemp > 0 Then
                'estrae la risposta fino al secondo a capo
                myReturnString = Mid(myresponse, k + 1, 5)
                ' Same conversion as PRUM: '00090' returns 'TAUM,90', and non-numeric text ends in
                ' the handler with ''.
                cmdTAUMOLD = "TAUM," & CInt(myReturnString)

            Else
                'se non ci siamo nemmeno con il secondo a capo il messaggio non va bene
                myReturnString = ""
                cmdTAUMOLD = ""
            End If
        Else
            'se non rispetta l'intestazione il messaggio non va bene
            myReturnString = ""
            cmdTAUMOLD = ""
        End If
        RxMessage = ""
        Exit Function
ErrorHandle:
        '
    End Function

End Class
