' Runs request/response exchanges with a device for the UGF, CGP and ZTP commands, where "<"
' commands read values and ">" commands write them. Each method fills TxMessage, sends it with
' WriteSerial, waits through ReadSerial for a reply ending in "*!" plus CRLF, inspects RxMessage
' and then clears it, so all of them share TxMessage, RxMessage and RxON and must not run at the
' same time. When CallingFormName is "TCPIP", the request is wrapped as "C*SNG",
' DeviceDestination, the command and "*!", a ricevi thread is started, and the caller pumps the UI
' until RxON is False before reading. Read methods return the command name, a comma and the
' payload, write methods return a name ending in WOK or WKO, and a failed read gives an empty
' string. The OLD methods repeat only the serial path, and two helpers normalise date text and
' decimal commas.
Partial Public Class NaNoProtocol



#Region "UGFOLD: UGF senza >"

    'UGF senza >, Return: "UGF,v1,v2,...,vn."
    '----------------------------------------------------------------------------
    Private Function cmdUGFOLD(Optional ByVal CallingFormName As String = "") As String
        ' Any runtime error jumps to ErrorHandler, which exits without assigning the function
        ' result, so the caller gets Nothing rather than an empty string; every command method
        ' below follows the same pattern.
        On Error GoTo ErrorHandler

        Dim Answer As String = ""
        Dim posizione1 As Integer
        Dim posizione2 As Integer
        Dim strbuffer As String
        Dim Temporanea As String

        TxMessage = ""
        'invio comando
        Answer = ""
        ' The serial request is CharUsedForComm followed by "<UGF" with no trailer, and the reply
        ' is read up to the "*!" plus CRLF terminator.
        TxMessage = CharUsedForComm & "<UGF"
        WriteSerial(CallingFormName)
        'ricezione risposta
        If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
            Return Answer
        End If
        strbuffer = RxMessage
        ' Only a reply that starts exactly with "UGF:" is parsed; any other completed reply yields
        ' an empty string.
        If Mid(strbuffer, 1, 4) = "UGF:" Then
            posizione1 = InStr(strbuffer, ":")
            ' posizione2 only confirms that a CRLF follows the colon; the slice below does not use
            ' its value.
            posizione2 = InStr(posizione1 + 1, strbuffer, vbCrLf)
            If posizione2 > 0 Then
                Temporanea = Mid(strbuffer, posizione1 + 1)
                ' Drops the last five characters of the text after the colon. For "UGF:12,34;*!"
                ' plus CRLF, the tail "12,34;*!" plus CRLF has ten characters, so "12,34" is kept
                ' and Answer becomes "UGF,12,34".
                Temporanea = Mid(Temporanea, 1, Len(Temporanea) - 5)
                Answer = "UGF," & Trim(Temporanea)
            Else
                Answer = ""
            End If
        Else
            Answer = ""
        End If
        ' RxMessage is cleared after a completed read, so the next command starts parsing from an
        ' empty buffer.
        RxMessage = ""
        Return Answer

ErrorHandler:
        Exit Function
    End Function

#End Region

    ''' <summary>
    ''' Reads the UGF values from the device named by DeviceDestination over TCPIP, or from the
    ''' directly connected device otherwise, and returns "UGF," plus the payload or an empty string.
    ''' </summary>
    Private Function cmdUGF(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        On Error GoTo ErrorHandler

        Dim Answer As String = ""
        Dim posizione1 As Integer
        Dim posizione2 As Integer
        Dim strbuffer As String
        Dim Temporanea As String

        If CallingFormName = "TCPIP" Then
            'invio comando
            Answer = ""
            TxMessage = ""
            Answer = ""
            ' TCPIP frame: "C*SNG", the destination id, CharUsedForComm, "<UGF" and a closing
            ' "*!". The reply is expected to echo "C*SNG" and the same id before "UGF:".
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<UGF" & "*!"
            ' RxON is raised before sending so that the wait loop below blocks until it goes back
            ' to False; nothing in this method sets it back.
            RxON = True
            WriteSerial(CallingFormName)

            ' ricevi runs on its own thread and receives the reply terminator as its argument,
            ' while this thread keeps the Windows Forms message loop alive with DoEvents and
            ' sleeps 200 ms on each pass.
            Dim t As New System.Threading.Thread(AddressOf ricevi)
            t.Start("*!" & vbCrLf)
            ' This loop has no timeout of its own: it ends only once RxON becomes False.
            Do While (RxON = True)
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            Loop
            ' After the wait, ReadSerial is still called with the same terminator before RxMessage
            ' is parsed.
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Return Answer
            End If
            strbuffer = RxMessage
            ' Unlike the serial branch, the echoed prefix may appear anywhere in the buffer, not
            ' only at its start.
            If InStr(strbuffer, "C*SNG" & DeviceDestination & "UGF:") > 0 Then
                ' The slice starts after the first colon in the whole buffer, which is the colon
                ' after "UGF" only while DeviceDestination holds no colon.
                posizione1 = InStr(strbuffer, ":")
                posizione2 = InStr(posizione1 + 1, strbuffer, vbCrLf)
                If posizione2 > 0 Then
                    Temporanea = Mid(strbuffer, posizione1 + 1)
                    Temporanea = Mid(Temporanea, 1, Len(Temporanea) - 5)
                    Answer = "UGF," & Trim(Temporanea)
                Else
                    Answer = ""
                End If
            Else
                Answer = ""
            End If
            RxMessage = ""
            Return Answer
        Else
            'invio comando
            Answer = ""
            TxMessage = ""
            Answer = ""
            ' The serial path performs the same exchange and parsing as cmdUGFOLD.
            TxMessage = CharUsedForComm & "<UGF"
            WriteSerial(CallingFormName)

            'ricezione risposta
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Return Answer
            End If
            strbuffer = RxMessage
            If Mid(strbuffer, 1, 4) = "UGF:" Then
                posizione1 = InStr(strbuffer, ":")
                posizione2 = InStr(posizione1 + 1, strbuffer, vbCrLf)
                If posizione2 > 0 Then
                    Temporanea = Mid(strbuffer, posizione1 + 1)
                    Temporanea = Mid(Temporanea, 1, Len(Temporanea) - 5)
                    Answer = "UGF," & Trim(Temporanea)
                Else
                    Answer = ""
                End If
            Else
                Answer = ""
            End If
            RxMessage = ""
            Return Answer

        End If


ErrorHandler:
        Exit Function
    End Function

#Region "UGFWOLD: UGFW senza >"

    ''' <summary>
    ''' Sends "&gt;UGF" with strFormatIndex appended as given, with no padding or validation, and
    ''' reports whether the device acknowledged it.
    ''' </summary>
    Private Function cmdUGFWOLD(ByVal strFormatIndex As String, Optional ByVal CallingFormName As String = "") As String
        On Error GoTo ErrorHandler

        Dim Answer As String = ""
        Dim Aspetto As Boolean = False
        Dim strExpected As String
        Dim StrBuffer As String

        'invio comando
        strExpected = ""
        StrBuffer = ""
        TxMessage = ""
        'invio comando
        StrBuffer = ""
        TxMessage = CharUsedForComm & ">UGF" & strFormatIndex
        strExpected = "*!" & vbCrLf

        WriteSerial(CallingFormName)

        'attende risposta
        If ReadSerial(False, CallingFormName, TAGSIZE, strExpected) = False Then
            ' StrBuffer is still empty at this point, so a failed read returns an empty string
            ' rather than UGFWKO.
            Return StrBuffer 'server occupato o ha detto KO
        End If
        Dim Risposta As String
        Risposta = RxMessage

        'accetta solo se formata giusto
        Aspetto = False
        ' The acknowledgement is "UGF:>*!" followed by CRLF anywhere in the reply; a
        ' case-sensitive binary match chooses between UGFWOK and UGFWKO.
        If InStr(Risposta, "UGF:>*!" & vbCrLf, CompareMethod.Binary) > 0 Then
            Answer = "UGFWOK"
        Else
            Answer = "UGFWKO"
        End If

        RxMessage = ""
        Return Answer

ErrorHandler:
        Exit Function
    End Function

#End Region


    Private Function cmdUGFW(ByVal strFormatIndex As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        On Error GoTo ErrorHandler

        Dim Answer As String = ""
        Dim Aspetto As Boolean = False
        Dim strExpected As String
        Dim StrBuffer As String

        'invio comando
        strExpected = ""

        If CallingFormName = "TCPIP" Then
            'invio comando
            StrBuffer = ""
            TxMessage = ""
            'invio comando
            StrBuffer = ""
            ' The TCPIP write frame carries strFormatIndex unchanged, between ">UGF" and the
            ' closing "*!".
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">UGF" & strFormatIndex & "*!"
            strExpected = "*!" & vbCrLf
            RxON = True
            WriteSerial(CallingFormName)
            Dim t As New System.Threading.Thread(AddressOf ricevi)
            t.Start("*!" & vbCrLf)
            Do While (RxON = True)
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            Loop
            'attende risposta
            If ReadSerial(False, CallingFormName, TAGSIZE, strExpected) = False Then
                Return StrBuffer 'server occupato o ha detto KO
            End If
            Dim Risposta As String
            Risposta = RxMessage

            'accetta solo se formata giusto
            Aspetto = False
            ' Over TCPIP the acknowledgement must carry the "C*SNG" and destination id prefix, and
            ' the trailing CRLF is not part of the match.
            If InStr(Risposta, "C*SNG" & DeviceDestination & "UGF:>*" & "!", CompareMethod.Binary) > 0 Then
                Answer = "UGFWOK"
            Else
                Answer = "UGFWKO"
            End If

            RxMessage = ""
            Return Answer
        Else

            'invio comando
            StrBuffer = ""
            TxMessage = ""
            'invio comando
            StrBuffer = ""
            TxMessage = CharUsedForComm & ">UGF" & strFormatIndex
            strExpected = "*!" & vbCrLf

            WriteSerial(CallingFormName)

            'attende risposta
            If ReadSerial(False, CallingFormName, TAGSIZE, strExpected) = False Then
                Return StrBuffer 'server occupato o ha detto KO
            End If
            Dim Risposta As String
            Risposta = RxMessage


            'accetta solo se formata giusto
            Aspetto = False
            If InStr(Risposta, "UGF:>*!" & vbCrLf, CompareMethod.Binary) > 0 Then
                Answer = "UGFWOK"
            Else
                Answer = "UGFWKO"
            End If

            RxMessage = ""
            Return Answer
        End If

ErrorHandler:
        Exit Function
    End Function

#Region "CGP: Configuration get params"

    Private Function cmdCGP(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        'Return: "CGP,mm,P1POnOFF,P1Period,P1SyncHH,P1SyncNN,P1Readings,P1MonDay"
        'mm è la somma in char esadec dei 16 codici delle terne attive A1,A2,..,A15,EE 
        'se non c'è l'EE allora è in char esadec del num delle terne A1,..,A16
        On Error GoTo ErrorHandler

        Dim Answer As String = ""
        Dim posizione1 As Integer
        Dim posizione2 As Integer
        Dim strbuffer As String
        Dim Temporanea As String

        If CallingFormName = "TCPIP" Then
            'invio comando
            Answer = ""
            TxMessage = ""
            Answer = ""
            ' Builds the "<CGP" TCPIP frame with the same layout as the UGF read.
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<CGP" & "*!"
            RxON = True
            WriteSerial(CallingFormName)

            Dim t As New System.Threading.Thread(AddressOf ricevi)
            t.Start("*!" & vbCrLf)
            Do While (RxON = True)
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            Loop
            'ricezione risposta
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Return Answer
            End If
            strbuffer = RxMessage
            If InStr(strbuffer, "C*SNG" & DeviceDestination & "CGP:") > 0 Then
                posizione1 = InStr(strbuffer, ":")
                posizione2 = InStr(posizione1 + 1, strbuffer, vbCrLf)
                If posizione2 > 0 Then
                    Temporanea = Mid(strbuffer, posizione1 + 1)
                    Temporanea = Mid(Temporanea, 1, Len(Temporanea) - 5)
                    ' Same five-character trim as the UGF read, so the result is "CGP," followed
                    ' by the trimmed field list.
                    Answer = "CGP," & Trim(Temporanea)
                Else
                    Answer = ""
                End If
            Else
                Answer = ""
            End If
            RxMessage = ""
            Return Answer
        Else
            'invio comando
            Answer = ""
            TxMessage = ""
            Answer = ""
            ' The serial request writes a literal "*" before "<CGP" instead of CharUsedForComm, so
            ' its value does not change this frame.
            TxMessage = "*<CGP"
            WriteSerial(CallingFormName)

            'ricezione risposta
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Return Answer
            End If
            strbuffer = RxMessage
            If Mid(strbuffer, 1, 4) = "CGP:" Then
                posizione1 = InStr(strbuffer, ":")
                posizione2 = InStr(posizione1 + 1, strbuffer, vbCrLf)
                If posizione2 > 0 Then
                    Temporanea = Mid(strbuffer, posizione1 + 1)
                    Temporanea = Mid(Temporanea, 1, Len(Temporanea) - 5)
                    Answer = "CGP," & Trim(Temporanea)
                Else
                    Answer = ""
                End If
            Else
                Answer = ""
            End If
            RxMessage = ""
            Return Answer
        End If


ErrorHandler:
        Exit Function
    End Function

#End Region

#Region "CGPW: Configuration get params write"

    ''' <summary>
    ''' Writes six P2P configuration values as one fixed-width field string and returns CGPWOK or
    ''' CGPWKO, depending on the device's acknowledgement.
    ''' </summary>
    Private Function cmdCGPW(ByVal strP2POnOFF As String, ByVal strP2PPeriod As String, ByVal strP2PSyncHH As String, ByVal strP2PSyncNN As String, ByVal strP2PReadings As String, ByVal strP2PMonDay As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        'Return: "CGPWOK" o "CGPWKO"
        On Error GoTo ErrorHandler

        Dim Answer As String = ""
        Dim Aspetto As Boolean = False
        Dim strExpected As String
        Dim StrBuffer As String

        'invio comando
        strExpected = ""

        If CallingFormName = "TCPIP" Then
            StrBuffer = ""
            TxMessage = ""
            StrBuffer = ""
            ' Right pads each field with leading zeros and cuts it to its width: 1 digit, "#", 4,
            ' 2, ":", 2, 4, 2. With "1","15","7","30","5","3" the payload is "1#001507:30000503".
            ' An over-long value keeps only its rightmost characters, so period "12345" becomes
            ' "2345", and an empty value becomes all zeros.
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">CGP" & Right("0" & strP2POnOFF, 1) & "#" & Right("0000" & strP2PPeriod, 4) & Right("00" & strP2PSyncHH, 2) & ":" & Right("00" & strP2PSyncNN, 2) & Right("0000" & strP2PReadings, 4) & Right("00" & strP2PMonDay, 2) & "*!"
            strExpected = "*!" & vbCrLf

            RxON = True
            WriteSerial(CallingFormName)
            Dim t As New System.Threading.Thread(AddressOf ricevi)
            t.Start("*!" & vbCrLf)
            Do While (RxON = True)
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            Loop
            'attende risposta
            If ReadSerial(False, CallingFormName, 0, strExpected) = False Then
                Return StrBuffer 'server occupato o ha detto KO
            End If
            Dim Risposta As String
            Risposta = RxMessage

            'accetta solo se formata giusto
            Aspetto = False
            ' Success requires the echoed "C*SNG", the destination id and "CGP:>*!" together in
            ' the reply.
            If InStr(Risposta, "C*SNG" & DeviceDestination & "CGP:>*" & "!", CompareMethod.Binary) > 0 Then
                Answer = "CGPWOK"  'corretto 
            Else
                Answer = "CGPWKO"
            End If

            RxMessage = ""
            Return Answer
        Else
            StrBuffer = ""
            TxMessage = ""
            StrBuffer = ""
            ' The serial frame uses the same field layout after a literal "*>CGP" and carries no
            ' trailing "*!".
            TxMessage = "*>CGP" & Right("0" & strP2POnOFF, 1) & "#" & Right("0000" & strP2PPeriod, 4) & Right("00" & strP2PSyncHH, 2) & ":" & Right("00" & strP2PSyncNN, 2) & Right("0000" & strP2PReadings, 4) & Right("00" & strP2PMonDay, 2)
            strExpected = "*!" & vbCrLf

            WriteSerial(CallingFormName)

            'attende risposta
            If ReadSerial(False, CallingFormName, 0, strExpected) = False Then
                Return StrBuffer 'server occupato o ha detto KO
            End If
            Dim Risposta As String
            Risposta = RxMessage

            'accetta solo se formata giusto
            Aspetto = False
            ' The serial acknowledgement is "CGP:>*!" followed by CRLF.
            If InStr(Risposta, "CGP:" & ">*!" & vbCrLf, CompareMethod.Binary) > 0 Then
                Answer = "CGPWOK"  'corretto 
            Else
                Answer = "CGPWKO"
            End If

            RxMessage = ""
            Return Answer
        End If


ErrorHandler:
        Exit Function
    End Function

#End Region


    ''' <summary>
    ''' Formats d as year-month-day and 24-hour hour:minute:second, with zero-padded fields and a
    ''' four-digit year.
    ''' </summary>
    Private Function formattadataora(ByVal d As DateTime) As String
        ' Returns: "yyyy-MM-dd HH:mm:ss"
        formattadataora = String.Format("{0:yyyy-MM-dd HH:mm:ss}", d)
        formattadataora = formattadataora.Replace(".", ":")
        ' Turns any slash into a hyphen; with this pattern the date part already uses literal
        ' hyphens.
        formattadataora = formattadataora.Replace("/", "-")
        Return formattadataora
    End Function

    ''' <summary>
    ''' Replaces every comma with a dot, so "3,14" becomes "3.14" and "1,234,5" becomes "1.234.5"; a
    ''' Nothing argument raises a NullReferenceException.
    ''' </summary>
    Private Function formattavirgolaepunto(ByVal c As String) As String
        Return c.Replace(",", ".")
    End Function

#Region "ZTP: read UTC type E/I"

    ''' <summary>
    ''' Serial-only read of the E/I time type, using the same exchange and parsing as cmdUGFOLD with
    ''' "ZTP:" as the reply prefix.
    ''' </summary>
    Private Function cmdZTPOLD(Optional ByVal CallingFormName As String = "") As String
        'legge il tipo orario E/I
        On Error GoTo ErrorHandler

        Dim Answer As String = ""
        Dim posizione1 As Integer
        Dim posizione2 As Integer
        Dim strbuffer As String
        Dim Temporanea As String

        'invio comando
        Answer = ""
        TxMessage = ""
        Answer = ""
        TxMessage = CharUsedForComm & "<ZTP"

        WriteSerial(CallingFormName)

        'ricezione risposta
        If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
            Return Answer
        End If
        strbuffer = RxMessage
        If Mid(strbuffer, 1, 4) = "ZTP:" Then
            posizione1 = InStr(strbuffer, ":")
            posizione2 = InStr(posizione1 + 1, strbuffer, vbCrLf)
            If posizione2 > 0 Then
                Temporanea = Mid(strbuffer, posizione1 + 1)
                Temporanea = Mid(Temporanea, 1, Len(Temporanea) - 5)
                Answer = "ZTP," & Trim(Temporanea)
            Else
                Answer = ""
            End If
        Else
            Answer = ""
        End If
        RxMessage = ""
        Return Answer

ErrorHandler:
        Exit Function
    End Function

#End Region

    ''' <summary>
    ''' Read counterpart of cmdZTPW, with the same TCPIP and serial branches as cmdUGF.
    ''' </summary>
    Private Function cmdZTP(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        'legge il tipo orario E/I
        On Error GoTo ErrorHandler

        Dim Answer As String = ""
        Dim posizione1 As Integer
        Dim posizione2 As Integer
        Dim strbuffer As String
        Dim Temporanea As String

        If CallingFormName = "TCPIP" Then
            'invio comando
            TxMessage = ""
            Answer = ""

            ' Same frame layout as the UGF read, with "<ZTP" as the command.
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<ZTP" & "*!"

            RxON = True
            WriteSerial(CallingFormName)
            Dim t As New System.Threading.Thread(AddressOf ricevi)
            t.Start("*!" & vbCrLf)
            Do While (RxON = True)
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            Loop
            'ricezione risposta
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Return Answer
            End If
            strbuffer = RxMessage
            If InStr(strbuffer, "C*SNG" & DeviceDestination & "ZTP:") > 0 Then
                posizione1 = InStr(strbuffer, ":")
                posizione2 = InStr(posizione1 + 1, strbuffer, vbCrLf)
                If posizione2 > 0 Then
                    Temporanea = Mid(strbuffer, posizione1 + 1)
                    Temporanea = Mid(Temporanea, 1, Len(Temporanea) - 5)
                    ' A reply of "ZTP:E;*!" plus CRLF leaves the six-character tail "E;*!" plus
                    ' CRLF; dropping five characters keeps "E", giving "ZTP,E".
                    Answer = "ZTP," & Trim(Temporanea)
                Else
                    Answer = ""
                End If
            Else
                Answer = ""
            End If
            RxMessage = ""
            Return Answer
        Else
            'invio comando
            TxMessage = ""
            Answer = ""

            TxMessage = CharUsedForComm & "<ZTP"

            WriteSerial(CallingFormName)

            'ricezione risposta
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then
                Return Answer
            End If
            strbuffer = RxMessage
            If Mid(strbuffer, 1, 4) = "ZTP:" Then
                posizione1 = InStr(strbuffer, ":")
                posizione2 = InStr(posizione1 + 1, strbuffer, vbCrLf)
                If posizione2 > 0 Then
                    Temporanea = Mid(strbuffer, posizione1 + 1)
                    Temporanea = Mid(Temporanea, 1, Len(Temporanea) - 5)
                    Answer = "ZTP," & Trim(Temporanea)
                Else
                    Answer = ""
                End If
            Else
                Answer = ""
            End If
            RxMessage = ""
            Return Answer

        End If

ErrorHandler:
        Exit Function
    End Function


#Region "ZTPW: modify UTC type E/I"

    ''' <summary>
    ''' Sends "&gt;ZTP" with strUTCType appended unchanged; nothing checks before sending that the
    ''' value is E or I.
    ''' </summary>
    Private Function cmdZTPWOLD(ByVal strUTCType As String, Optional ByVal CallingFormName As String = "") As String
        'scrive il tipo orario E/I

        On Error GoTo ErrorHandler

        Dim Answer As String = ""
        Dim Aspetto As Boolean = False
        Dim strExpected As String
        Dim StrBuffer As String

        'invio comando
        strExpected = ""
        StrBuffer = ""
        TxMessage = ""

        StrBuffer = ""
        TxMessage = CharUsedForComm & ">ZTP" & strUTCType

        strExpected = "*!" & vbCrLf

        WriteSerial(CallingFormName)

        'attende risposta
        If ReadSerial(False, CallingFormName, TAGSIZE, strExpected) = False Then
            Return StrBuffer 'server occupato o ha detto KO
        End If
        Dim Risposta As String
        Risposta = RxMessage

        'accetta solo se formata giusto
        Aspetto = False
        If InStr(Risposta, "ZTP:>*!" & vbCrLf, CompareMethod.Binary) > 0 Then
            Answer = "ZTPWOK"
        Else
            Answer = "ZTPWKO"
        End If

        RxMessage = ""
        Return Answer
ErrorHandler:
        Exit Function
    End Function

#End Region

    Private Function cmdZTPW(ByVal strUTCType As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        'scrive il tipo orario E/I

        On Error GoTo ErrorHandler

        Dim Answer As String = ""
        Dim Aspetto As Boolean = False
        Dim strExpected As String
        Dim StrBuffer As String

        'invio comando
        strExpected = ""
        StrBuffer = ""

        If CallingFormName = "TCPIP" Then
            'invio comando
            TxMessage = ""

            StrBuffer = ""
            ' strUTCType is placed as given between ">ZTP" and the closing "*!".
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">ZTP" & strUTCType & "*!"

            strExpected = "*!" & vbCrLf
            RxON = True
            WriteSerial(CallingFormName)
            Dim t As New System.Threading.Thread(AddressOf ricevi)
            t.Start("*!" & vbCrLf)
            Do While (RxON = True)
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(200)
            Loop
            'attende risposta
            If ReadSerial(False, CallingFormName, TAGSIZE, strExpected) = False Then
                Return StrBuffer 'server occupato o ha detto KO
            End If
            Dim Risposta As String
            Risposta = RxMessage

            'accetta solo se formata giusto
            Aspetto = False
            ' This check has the same form as the TCPIP check in cmdUGFW, with "ZTP:>*!" as the
            ' acknowledgement.
            If InStr(Risposta, "C*SNG" & DeviceDestination & "ZTP:>*" & "!", CompareMethod.Binary) > 0 Then
                Answer = "ZTPWOK"
            Else
                Answer = "ZTPWKO"
            End If

            RxMessage = ""
            Return Answer

        Else
            TxMessage = ""
            StrBuffer = ""
            TxMessage = CharUsedForComm & ">ZTP" & strUTCType

            strExpected = "*!" & vbCrLf

            WriteSerial(CallingFormName)

            'attende risposta
            If ReadSerial(False, CallingFormName, TAGSIZE, strExpected) = False Then
                Return StrBuffer 'server occupato o ha detto KO
            End If
            Dim Risposta As String
            Risposta = RxMessage

            'accetta solo se formata giusto
            Aspetto = False
            ' A reply that holds "ZTP:>*!" plus CRLF anywhere counts as success; any other
            ' completed reply gives ZTPWKO.
            If InStr(Risposta, "ZTP:>*!" & vbCrLf, CompareMethod.Binary) > 0 Then
                Answer = "ZTPWOK"
            Else
                Answer = "ZTPWKO"
            End If

            RxMessage = ""
            Return Answer
        End If
' Reached only through On Error, because both branches above return before this label.
ErrorHandler:
        Exit Function
    End Function


End Class
