' Implements a group of device commands that read or write the language (IDM), the SETWT value and
' the AIU value, each as a request and reply exchange. Every command writes its text to a class
' field, sends it, passes "*!" plus CRLF as the reply terminator, tests the shared reply buffer,
' returns a short code such as "IDMOK2", "AIUWKO" or "SET_WT,...", and then empties that buffer.
' There are three paths. The local link uses WriteSerial and ReadSerial. A relay, chosen when
' CallingFormName is "TCPIP", wraps the command in "C*SNG", the destination id and "*!", and also
' waits on a separate receive thread. The Remote functions drive a GSM modem through TxMessageOUT
' and RxMessageOUT. Because TxMessage, RxMessage, RxON and the modem buffers are class fields, one
' exchange has to end before the next one starts.
Imports System.Threading
Imports System.IO.Ports
Imports System.Windows.Forms
Imports System.Security.Principal

Partial Public Class NaNoProtocol
    Implements _NaNoProtocol


    'NUOVI COMANDI V12
    Private Function cmdIDMW(ByVal NumLanguage As Integer, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        ' Writes language number NumLanguage and returns "IDMWOK" when the acknowledgement matches
        ' and "IDMWKO" when a reply arrives but differs. It returns "" when ReadSerial fails or a
        ' runtime error jumps to ConnErr, because the return value is set to "" before anything is
        ' sent.
        On Error GoTo ConnErr
        Dim CheckRx As String
        Dim strCommand As String

        ' Only the literal "TCPIP" selects the relay path; any other CallingFormName, including
        ' the empty default, takes the local branch and is handed on to WriteSerial and ReadSerial
        ' unchanged.
        If CallingFormName = "TCPIP" Then
            TxMessage = ""
            cmdIDMW = ""

            ' The relay frame is "C*SNG", the destination id, the device command and a closing
            ' "*!"; with NumLanguage 2 the device command part is CharUsedForComm followed by
            ' ">IDM2".
            TxMessage = "C*SNG" + DeviceDestination + CharUsedForComm + ">IDM" & NumLanguage & "*!"

            ' RxON is raised before sending and the loop below polls it; nothing in this file
            ' lowers it, so ending the wait depends on ricevi or other code setting it to False.
            RxON = True
            WriteSerial(CallingFormName)

            ' ricevi runs on its own thread with the terminator as its argument, while this thread
            ' pumps the message queue with DoEvents and sleeps 200 ms per pass so forms stay
            ' responsive; the loop has no limit of its own.
            Dim ThreadRicevi As New System.Threading.Thread(AddressOf Me.ricevi)
            ThreadRicevi.Start("*!" & vbCrLf)

            While (RxON)
                System.Windows.Forms.Application.DoEvents()
                ' wait Windows, not me
                System.Threading.Thread.Sleep(200)
            End While

            ' Even after the thread's wait, ReadSerial is still called with the same terminator; a
            ' False result returns "" and leaves RxMessage as it is.
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function

            ' The relay acknowledgement may sit anywhere in the buffer, since InStr is used, but
            ' it must carry the same destination id that was sent, followed by "IDM:>*!".
            CheckRx = RxMessage
            'queste lo stesso
            If InStr(CheckRx, "C*SNG" + DeviceDestination + "IDM:>*!") > 0 Then
                strCommand = "IDMWOK"
            Else
                strCommand = "IDMWKO"
            End If
            ' RxMessage is shared by all the local and relay commands and is emptied here once the
            ' reply has been classified.
            RxMessage = ""
            cmdIDMW = strCommand
        Else
            TxMessage = ""
            cmdIDMW = ""

            ' On the local link the command goes out bare, without the relay frame or a closing
            ' "*!".
            TxMessage = CharUsedForComm + ">IDM" & NumLanguage

            WriteSerial(CallingFormName)

            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function

            ' Here the acknowledgement must open the reply: Mid takes 9 characters, the 7 of
            ' "IDM:>*!" plus CR and LF, so any leading text gives "IDMWKO".
            CheckRx = RxMessage
            'queste lo stesso
            If Mid(CheckRx, 1, 9) = "IDM:>*!" & vbCrLf Then
                strCommand = "IDMWOK"
            Else
                strCommand = "IDMWKO"
            End If
            RxMessage = ""
            cmdIDMW = strCommand
        End If
' ConnErr sits at the very end, so after an error the clearing of RxMessage is skipped and the
' function returns the value last assigned to it, which is "" until the final assignment.
ConnErr:
    End Function

    ''' <summary>
    ''' Language write over the GSM modem. It has no On Error handler, so runtime errors reach the
    ''' caller, and a reply that does not match gives "" rather than a KO code.
    ''' </summary>
    Private Function cmdIDMWRemote(ByVal NumLanguage As Integer, Optional ByVal CallingFormName As String = "") As String
        TxMessageOUT = ""
        cmdIDMWRemote = ""
        Dim CheckRx As String
        Dim strCommand As String

        TxMessageOUT = CharUsedForComm + ">IDM" & NumLanguage

        ' The modem path appends CRLF itself and passes 3 as ReadModemGSM's first argument, where
        ' the scheduled variants below pass 6.
        WriteModemGSM(TxMessageOUT & vbCrLf, CallingFormName)

        If ReadModemGSM(3, False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function

        CheckRx = RxMessageOUT
        ' The modem buffer starts with the echo of the sent command; comparing 5 characters with
        ' CharUsedForComm plus ">IDM" holds only if CharUsedForComm is one character, and the
        ' language digits after the echo are not compared.
        If Mid(CheckRx, 1, 5) = CharUsedForComm + ">IDM" Then
            ' The first CRLF ends the echo line, and a second CRLF after it must exist, so a
            ' complete reply line has to follow the echo, otherwise the result is "".
            Dim positizeroizero As Integer = InStr(1, CheckRx, vbCrLf)
            Dim posiokizero As Integer = InStr(positizeroizero + 2, CheckRx, vbCrLf)
            Dim strRis As String
            If posiokizero > 0 Then
                strRis = Mid(CheckRx, positizeroizero + 6)
                ' Success only needs one of the five language names anywhere in the buffer; the
                ' number that was written is not checked against the reply.
                If InStr(CheckRx, "ITALIAN") > 0 Or InStr(CheckRx, "ENGLISH") > 0 Or InStr(CheckRx, "FRENCH") > 0 Or InStr(CheckRx, "SPANISH") > 0 Or InStr(CheckRx, "LOCAL") > 0 Then
                    strCommand = "IDMWOK"
                Else
                    strCommand = ""
                End If
            Else
                strCommand = ""
            End If
        Else
            strCommand = ""
        End If

        RxMessageOUT = ""
        cmdIDMWRemote = strCommand
    End Function

    'VECCHI COMANDI V12
    Private Function cmdIDMOLD(Optional ByVal CallingFormName As String = "") As String
        ' Legacy read of the language setting over the local link, with the same checks as the
        ' local branch of cmdIDM.
        On Error GoTo ConnErr
        Dim CheckRx As String
        Dim strCommand As String

        TxMessage = ""
        cmdIDMOLD = ""

        TxMessage = CharUsedForComm + "<IDM"

        WriteSerial(CallingFormName)

        If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function

        CheckRx = RxMessage
        ' The reply must begin with "IDM:" and hold a CRLF after the colon; otherwise "" is
        ' returned.
        If Mid(CheckRx, 1, 4) = "IDM:" Then
            Dim positizero As Integer = InStr(CheckRx, ":")
            Dim posiok As Integer = InStr(positizero + 1, CheckRx, vbCrLf)
            Dim strRis As String
            If posiok > 0 Then
                strRis = Mid(CheckRx, positizero + 1)
                ' Names are tested in a fixed order and the first hit wins, so a reply such as
                ' "IDM:ITALIAN,ENGLISH,..." yields "IDMOK0", while ENGLISH, FRENCH, SPANISH or
                ' LOCAL alone give 1 to 4. The whole buffer is searched, not just the text after
                ' the colon.
                If InStr(CheckRx, "ITALIAN") > 0 Then
                    strCommand = "IDMOK0"
                ElseIf InStr(CheckRx, "ENGLISH") > 0 Then
                    strCommand = "IDMOK1"
                ElseIf InStr(CheckRx, "FRENCH") > 0 Then
                    strCommand = "IDMOK2"
                ElseIf InStr(CheckRx, "SPANISH") > 0 Then
                    strCommand = "IDMOK3"
                ElseIf InStr(CheckRx, "LOCAL") > 0 Then
                    strCommand = "IDMOK4"
                Else
                    strCommand = ""
                End If
            Else
                strCommand = ""
            End If
        Else
            strCommand = ""
        End If
        RxMessage = ""
        cmdIDMOLD = strCommand
ConnErr:
    End Function

    Private Function cmdIDM(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        ' Reads the language setting and returns "IDMOK0" to "IDMOK4" from the first language name
        ' found, or "" for a failed, malformed or unrecognised reply.
        On Error GoTo ConnErr
        Dim CheckRx As String
        Dim strCommand As String

        If CallingFormName = "TCPIP" Then
            TxMessage = ""
            cmdIDM = ""

            TxMessage = "C*SNG" + DeviceDestination + CharUsedForComm + "<IDM*!"

            RxON = True
            WriteSerial(CallingFormName)

            Dim ThreadRicevi As New System.Threading.Thread(AddressOf Me.ricevi)
            ThreadRicevi.Start("*!" & vbCrLf)

            While (RxON)
                System.Windows.Forms.Application.DoEvents()
                ' wait Windows, not me
                System.Threading.Thread.Sleep(200)
            End While

            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function

            CheckRx = RxMessage
            ' The relay reply must hold the destination id followed by "IDM:". The colon search
            ' then takes the first ':' in the whole buffer, so a destination id containing ':'
            ' would shift it.
            If InStr(CheckRx, "C*SNG" + DeviceDestination + "IDM:") > 0 Then
                Dim positizero As Integer = InStr(CheckRx, ":")
                Dim posiok As Integer = InStr(positizero + 1, CheckRx, "*!")
                Dim strRis As String
                If posiok > 0 Then
                    ' The length posiok minus positizero minus 2 goes negative when "*!" comes
                    ' right after the colon, as in "IDM:*!" (5 - 4 - 2 = -1). Mid then raises,
                    ' control jumps to ConnErr and "" is returned.
                    strRis = Mid(CheckRx, positizero + 1, posiok - positizero - 2)
                    If InStr(CheckRx, "ITALIAN") > 0 Then
                        strCommand = "IDMOK0"
                    ElseIf InStr(CheckRx, "ENGLISH") > 0 Then
                        strCommand = "IDMOK1"
                    ElseIf InStr(CheckRx, "FRENCH") > 0 Then
                        strCommand = "IDMOK2"
                    ElseIf InStr(CheckRx, "SPANISH") > 0 Then
                        strCommand = "IDMOK3"
                    ElseIf InStr(CheckRx, "LOCAL") > 0 Then
                        strCommand = "IDMOK4"
                    Else
                        strCommand = ""
                    End If
                Else
                    strCommand = ""
                End If
            Else
                strCommand = ""
            End If
            RxMessage = ""
            cmdIDM = strCommand
        Else
            TxMessage = ""
            cmdIDM = ""

            TxMessage = CharUsedForComm + "<IDM"

            WriteSerial(CallingFormName)

            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function

            CheckRx = RxMessage
            ' This local branch repeats cmdIDMOLD's checks and codes exactly.
            If Mid(CheckRx, 1, 4) = "IDM:" Then
                Dim positizero As Integer = InStr(CheckRx, ":")
                Dim posiok As Integer = InStr(positizero + 1, CheckRx, vbCrLf)
                Dim strRis As String
                If posiok > 0 Then
                    strRis = Mid(CheckRx, positizero + 1)
                    If InStr(CheckRx, "ITALIAN") > 0 Then
                        strCommand = "IDMOK0"
                    ElseIf InStr(CheckRx, "ENGLISH") > 0 Then
                        strCommand = "IDMOK1"
                    ElseIf InStr(CheckRx, "FRENCH") > 0 Then
                        strCommand = "IDMOK2"
                    ElseIf InStr(CheckRx, "SPANISH") > 0 Then
                        strCommand = "IDMOK3"
                    ElseIf InStr(CheckRx, "LOCAL") > 0 Then
                        strCommand = "IDMOK4"
                    Else
                        strCommand = ""
                    End If
                Else
                    strCommand = ""
                End If
            Else
                strCommand = ""
            End If
            RxMessage = ""
            cmdIDM = strCommand
        End If
ConnErr:
    End Function

    ''' <summary>
    ''' Language read over the GSM modem; there is no On Error handler, so exceptions reach the
    ''' caller.
    ''' </summary>
    Private Function cmdIDMRemote(Optional ByVal CallingFormName As String = "") As String
        TxMessageOUT = ""
        cmdIDMRemote = ""
        Dim CheckRx As String
        Dim strCommand As String

        TxMessageOUT = CharUsedForComm + "<IDM"

        WriteModemGSM(TxMessageOUT & vbCrLf, CallingFormName)

        If ReadModemGSM(3, False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function

        'ECHO=CharUsedForComm + "<IDM" & vbCrLf  RISPOSTA=<IDM:ITALIAN,ENGLISH,FRENCH,SPANISH,LOCAL,QUICKCARE,FIXED,MOBILE*!<cr><lf>
        CheckRx = RxMessageOUT
        ' Five characters are compared, so CharUsedForComm must be one character. The name scan
        ' that follows covers the echo too, which does not matter here because the echo "<IDM"
        ' contains none of the names.
        If Mid(CheckRx, 1, 5) = CharUsedForComm + "<IDM" Then
            Dim positizeroizero As Integer = InStr(1, CheckRx, vbCrLf)
            Dim posiokizero As Integer = InStr(positizeroizero + 2, CheckRx, vbCrLf)
            Dim strRis As String
            If posiokizero > 0 Then
                strRis = Mid(CheckRx, positizeroizero + 6)
                If InStr(CheckRx, "ITALIAN") > 0 Then
                    strCommand = "IDMOK0"
                ElseIf InStr(CheckRx, "ENGLISH") > 0 Then
                    strCommand = "IDMOK1"
                ElseIf InStr(CheckRx, "FRENCH") > 0 Then
                    strCommand = "IDMOK2"
                ElseIf InStr(CheckRx, "SPANISH") > 0 Then
                    strCommand = "IDMOK3"
                ElseIf InStr(CheckRx, "LOCAL") > 0 Then
                    strCommand = "IDMOK4"
                Else
                    strCommand = ""
                End If
            Else
                strCommand = ""
            End If
        Else
            strCommand = ""
        End If

        RxMessageOUT = ""
        cmdIDMRemote = strCommand
    End Function

    ''' <summary>
    ''' Reads the SETWT value. The result is "SET_WT," plus the trimmed text from "NG-" up to the
    ''' first ':'. For example, a reply "NG-1:..." gives "SET_WT,NG-1".
    ''' </summary>
    Private Function cmdSET_WT(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        On Error GoTo ConnErr
        Dim CheckRx As String
        Dim strCommand As String

        If CallingFormName = "TCPIP" Then
            TxMessage = ""
            cmdSET_WT = ""

            TxMessage = "C*SNG" + DeviceDestination + CharUsedForComm + "<SETWT*!"

            RxON = True
            WriteSerial(CallingFormName)

            Dim ThreadRicevi As New System.Threading.Thread(AddressOf Me.ricevi)
            ThreadRicevi.Start("*!" & vbCrLf)

            While (RxON)
                System.Windows.Forms.Application.DoEvents()
                ' wait Windows, not me
                System.Threading.Thread.Sleep(200)
            End While

            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function

            CheckRx = RxMessage
            If InStr(CheckRx, "C*SNG" + DeviceDestination + "NG-") > 0 Then
                Dim positizero As Integer = InStr(CheckRx, "NG-")
                ' posiok is the first ':' in the whole buffer, not the first after "NG-"; were a
                ' ':' to come earlier, the length would be negative, Mid would raise and ConnErr
                ' would return "".
                Dim posiok As Integer = InStr(CheckRx, ":")
                Dim strRis As String
                If posiok > 0 Then
                    strRis = Mid(CheckRx, positizero, posiok - positizero)
                    strCommand = "SET_WT," & Trim(strRis)
                Else
                    strCommand = ""
                End If
            Else
                strCommand = ""
            End If
            RxMessage = ""
            cmdSET_WT = strCommand
        Else
            TxMessage = ""
            cmdSET_WT = ""

            TxMessage = CharUsedForComm + "<SETWT"

            WriteSerial(CallingFormName)

            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function

            CheckRx = RxMessage
            ' Locally the reply must start with "NG-", so positizero is 1 and the slice runs from
            ' the start of the buffer to the first ':'.
            If Mid(CheckRx, 1, 3) = "NG-" Then
                Dim positizero As Integer = InStr(CheckRx, "NG-")
                Dim posiok As Integer = InStr(CheckRx, ":")
                Dim strRis As String
                If posiok > 0 Then
                    strRis = Mid(CheckRx, positizero, posiok - positizero)
                    strCommand = "SET_WT," & Trim(strRis)
                Else
                    strCommand = ""
                End If
            Else
                strCommand = ""
            End If
            RxMessage = ""
            cmdSET_WT = strCommand
        End If
ConnErr:
    End Function

    ''' <summary>
    ''' Modem read of SETWT. With FromScheduling True, ReadModemGSM receives 6 instead of 3, and a
    ''' failed read resends the command until tCount reaches 6, which allows at most six sends
    ''' before "" is returned.
    ''' </summary>
    Private Function cmdSET_WTRemote(Optional ByVal FromScheduling As Boolean = False, Optional ByVal CallingFormName As String = "") As String
        On Error GoTo ConnErr
        Dim CheckRx As String
        Dim strCommand As String
        Dim maxTry As Integer
        If FromScheduling Then
            maxTry = 6
        Else
            maxTry = 3
        End If
        ' tCount is shared with the echo check below, so read failures and missing replies count
        ' toward the same limit of 6.
        Dim tCount As Long = 0

' Each pass through GoBack resets the return value to "", so the function yields "" unless the
' final parse succeeds.
GoBack:
        TxMessageOUT = ""
        cmdSET_WTRemote = ""

        TxMessageOUT = CharUsedForComm + "<SETWT"
        WriteModemGSM(TxMessageOUT & vbCrLf, CallingFormName)
        If ReadModemGSM(maxTry, False, CallingFormName, 0, "*!" & vbCrLf) = False Then
            If FromScheduling Then
                tCount = tCount + 1
                If (tCount >= 6) Then
                    Exit Function
                Else
                    RxMessageOUT = ""
                    GoTo GoBack
                End If
            Else
                Exit Function
            End If
        End If

        'in caso di Scheduling, visto che può partire un SendAgenda che mi inserisce l'eco
        'della Agenda in RxMessageOUT allora io passo direttamente a RxMessage, poi dopo vedo che risposta sia
        If FromScheduling Then
            ' The scheduled path tests for "NG-" anywhere and then cuts the buffer to start at the
            ' echo. If "NG-" is present but the echo is not, InStr gives 0, Mid raises on a start
            ' of 0, and ConnErr returns "".
            If InStr(1, RxMessageOUT, "NG-") > 0 Then
                RxMessageOUT = Mid(RxMessageOUT, InStr(1, RxMessageOUT, CharUsedForComm + "<SETWT"))
            Else
                ' Without "NG-" the counter rises and the command is resent. Unlike the
                ' read-failure branch, RxMessageOUT is not emptied before that resend.
                tCount = tCount + 1
                If (tCount >= 6) Then
                    '6-5-2006 non torna più indietro e restituisce strCommand = "" perchè sicuramente
                    'arrivando qui non è una <SETWT è arrivata per forza una risposta ad una AGENDA
                Else
                    'torna indietro a vedere se una delle 5 successive RxMessage conterrà la risposta
                    'alla <SETWT
                    GoTo GoBack
                End If
            End If
        End If

        'ECHO=CharUsedForComm + "<SETWT" & vbCrLf  RISPOSTA=@SETWT:<<NG-1:quaranta:>*!<cr><lf>
        CheckRx = RxMessageOUT
        ' 7 characters are compared with CharUsedForComm plus the 6 of "<SETWT", so
        ' CharUsedForComm must be one character.
        If Mid(CheckRx, 1, 7) = CharUsedForComm + "<SETWT" Then
            ' TAGSIZE marks where the value begins. strRis is everything from TAGSIZE+1 up to, but
            ' not including, the next CRLF, and it is appended without Trim. A CRLF right at
            ' TAGSIZE+1 gives "SET_WT,", and no CRLF gives "".
            Dim posiinizio As Integer = TAGSIZE
            Dim posiok As Integer = InStr(posiinizio + 1, CheckRx, vbCrLf)
            Dim strRis As String
            If posiok > 0 Then
                strRis = Mid(CheckRx, posiinizio + 1, posiok - posiinizio - 1)
                strCommand = "SET_WT," + strRis
            Else
                strCommand = ""
            End If
        Else
            strCommand = ""
        End If

        RxMessageOUT = ""
        cmdSET_WTRemote = strCommand
ConnErr:
    End Function

    'VECCHI COMANDI V12
    Private Function cmdSET_WTW(ByVal intWT As Integer, Optional ByVal CallingFormName As String = "") As String
        ' Legacy write of intWT over the local link; intWT 3 sends CharUsedForComm plus ">SETWT3".
        ' The slice starts after the first '-', so "NG-1:..." gives "SET_WT,1", not the
        ' "SET_WT,NG-1" that cmdSET_WT produces.
        On Error GoTo ConnErr
        Dim CheckRx As String
        Dim strCommand As String

        TxMessage = ""
        cmdSET_WTW = ""

        TxMessage = CharUsedForComm + ">SETWT" & intWT

        WriteSerial(CallingFormName)

        If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function

        CheckRx = RxMessage
        If Mid(CheckRx, 1, 3) = "NG-" Then
            Dim positizero As Integer = InStr(CheckRx, "-")
            Dim posiok As Integer = InStr(CheckRx, ":")
            Dim strRis As String
            If posiok > 0 Then
                ' The length posiok minus positizero minus 1 stops the slice just before the ':'.
                ' A ':' before the '-' would make it negative, raise, and return "" through
                ' ConnErr.
                strRis = Mid(CheckRx, positizero + 1, posiok - positizero - 1)
                strCommand = "SET_WT," & strRis
            Else
                strCommand = ""
            End If
        Else
            strCommand = ""
        End If
        RxMessage = ""
        cmdSET_WTW = strCommand
ConnErr:
    End Function

    ''' <summary>
    ''' Modem write of SETWT with the same retry scheme as cmdSET_WTRemote, except that the
    ''' scheduled check looks for the echo of "&gt;SETWT" rather than for "NG-".
    ''' </summary>
    Private Function cmdSET_WTWRemote(ByVal intWT As Integer, Optional ByVal FromScheduling As Boolean = False, Optional ByVal CallingFormName As String = "") As String
        On Error GoTo ConnErr
        Dim CheckRx As String
        Dim strCommand As String
        Dim maxTry As Integer
        If FromScheduling Then
            maxTry = 6
        Else
            maxTry = 3
        End If
        Dim tCount As Long = 0

GoBack:
        TxMessageOUT = ""
        cmdSET_WTWRemote = ""

        TxMessageOUT = CharUsedForComm + ">SETWT" & intWT
        WriteModemGSM(TxMessageOUT & vbCrLf, CallingFormName)
        If ReadModemGSM(maxTry, False, CallingFormName, 0, "*!" & vbCrLf) = False Then
            If FromScheduling Then
                tCount = tCount + 1
                If (tCount >= 6) Then
                    Exit Function
                Else
                    RxMessageOUT = ""
                    GoTo GoBack
                End If
            Else
                Exit Function
            End If
        End If

        'in caso di Scheduling, visto che può partire un SendAgenda che mi inserisce l'eco
        'della Agenda in RxMessageOUT allora io passo direttamente a RxMessage, poi dopo vedo che risposta sia
        If FromScheduling Then
            ' In the scheduled path the buffer is cut to start at the echoed command, which drops
            ' any earlier text. Without the echo the command is resent while tCount stays below 6.
            If InStr(1, RxMessageOUT, CharUsedForComm + ">SETWT") > 0 Then
                RxMessageOUT = Mid(RxMessageOUT, InStr(1, RxMessageOUT, CharUsedForComm + ">SETWT"))
            Else
                tCount = tCount + 1
                ' When tCount reaches 6 the empty Then branch falls through to parse the uncut
                ' buffer, which gives "" unless the buffer already starts with the echo.
                If (tCount >= 6) Then
                Else
                    GoTo GoBack
                End If
            End If
        End If

        CheckRx = RxMessageOUT
        ' Seven characters are compared, so CharUsedForComm must be one character; the intWT
        ' digits that follow the echo are not checked.
        If Mid(CheckRx, 1, 7) = CharUsedForComm + ">SETWT" Then   'se torna indietro al punto GoBack potrebbe ricadevi qua se contestualmente rientra anche la risposta ad una 
            ' Parsing matches cmdSET_WTRemote: the value is the text from TAGSIZE+1 up to the next
            ' CRLF.
            Dim posiinizio As Integer = TAGSIZE
            Dim posiok As Integer = InStr(posiinizio + 1, CheckRx, vbCrLf)
            Dim strRis As String
            If posiok > 0 Then
                strRis = Mid(CheckRx, posiinizio + 1, posiok - posiinizio - 1)
                strCommand = "SET_WT," + strRis
            Else
                strCommand = ""
            End If
        Else
            strCommand = ""
        End If
        RxMessageOUT = ""
        cmdSET_WTWRemote = strCommand
ConnErr:
    End Function

    ''' <summary>
    ''' Legacy AIU read over the local link. It returns "AIU," plus the 8 characters after the first
    ''' ':'. For example, "AIU:00000000*!" gives "AIU,00000000".
    ''' </summary>
    Private Function cmdAIUOLD(Optional ByVal CallingFormName As String = "") As String
        On Error GoTo ConnErr
        Dim CheckRx As String
        Dim strAIU As String
        Dim strCommand As String

        TxMessage = ""
        cmdAIUOLD = ""

        TxMessage = CharUsedForComm + "<AIU"

        WriteSerial(CallingFormName)

        If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function

        CheckRx = RxMessage
        If Mid(CheckRx, 1, 4) = "AIU:" Then
            Dim positizero As Integer = InStr(CheckRx, ":")
            Dim posiok As Integer = InStr(positizero + 1, CheckRx, vbCrLf)
            Dim strRis As String
            If posiok > 0 Then
                ' The width of 8 is fixed. A shorter value pulls in the terminator: "AIU:1234*!"
                ' plus CRLF yields "1234*!" followed by CR and LF, because Mid does not stop at
                ' "*!".
                strRis = Mid(CheckRx, positizero + 1, 8)
                strAIU = strRis
                strCommand = "AIU," & strAIU
            Else
                strCommand = ""
            End If
        Else
            strCommand = ""
        End If
        RxMessage = ""
        cmdAIUOLD = strCommand
ConnErr:
    End Function

    ''' <summary>
    ''' AIU read with the same relay or local split as cmdIDM; the local branch matches cmdAIUOLD.
    ''' </summary>
    Private Function cmdAIU(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        On Error GoTo ConnErr
        Dim CheckRx As String
        Dim strAIU As String
        Dim strCommand As String

        If CallingFormName = "TCPIP" Then
            TxMessage = ""
            cmdAIU = ""

            TxMessage = "C*SNG" + DeviceDestination + CharUsedForComm + "<AIU*!"

            RxON = True
            WriteSerial(CallingFormName)

            Dim ThreadRicevi As New System.Threading.Thread(AddressOf Me.ricevi)
            ThreadRicevi.Start("*!" & vbCrLf)

            While (RxON)
                System.Windows.Forms.Application.DoEvents()
                ' wait Windows, not me
                System.Threading.Thread.Sleep(200)
            End While

            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function

            CheckRx = RxMessage
            If InStr(CheckRx, "C*SNG" + DeviceDestination + "AIU:") > 0 Then
                ' In the relay reply, the first ':' in the buffer is the one after "AIU" only
                ' while no ':' appears earlier, for example in the destination id.
                Dim positizero As Integer = InStr(CheckRx, ":")
                Dim posiok As Integer = InStr(positizero + 1, CheckRx, vbCrLf)
                Dim strRis As String
                If posiok > 0 Then
                    strRis = Mid(CheckRx, positizero + 1, 8)
                    strAIU = strRis
                    strCommand = "AIU," & strAIU
                Else
                    strCommand = ""
                End If
            Else
                strCommand = ""
            End If
            RxMessage = ""
            cmdAIU = strCommand
        Else
            TxMessage = ""
            cmdAIU = ""

            TxMessage = CharUsedForComm + "<AIU"

            WriteSerial(CallingFormName)

            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function

            CheckRx = RxMessage
            If Mid(CheckRx, 1, 4) = "AIU:" Then
                Dim positizero As Integer = InStr(CheckRx, ":")
                Dim posiok As Integer = InStr(positizero + 1, CheckRx, vbCrLf)
                Dim strRis As String
                If posiok > 0 Then
                    strRis = Mid(CheckRx, positizero + 1, 8)
                    strAIU = strRis
                    strCommand = "AIU," & strAIU
                Else
                    strCommand = ""
                End If
            Else
                strCommand = ""
            End If
            RxMessage = ""
            cmdAIU = strCommand
        End If
ConnErr:
    End Function

    ''' <summary>
    ''' Modem AIU read with the retry scheme of cmdSET_WTWRemote. Unlike the local variants, the
    ''' value is not cut at 8 characters but taken from TAGSIZE+1 up to the next CRLF.
    ''' </summary>
    Private Function cmdAIURemote(Optional ByVal FromScheduling As Boolean = False, Optional ByVal CallingFormName As String = "") As String
        On Error GoTo ConnErr
        Dim CheckRx As String
        Dim strCommand As String
        Dim maxTry As Integer
        If FromScheduling Then
            maxTry = 6
        Else
            maxTry = 3
        End If
        Dim tCount As Long = 0

GoBack:
        TxMessageOUT = ""
        cmdAIURemote = ""

        TxMessageOUT = CharUsedForComm + "<AIU"
        WriteModemGSM(TxMessageOUT & vbCrLf, CallingFormName)
        If ReadModemGSM(maxTry, False, CallingFormName, 0, "*!" & vbCrLf) = False Then
            If FromScheduling Then
                tCount = tCount + 1
                If (tCount >= 6) Then
                    Exit Function
                Else
                    RxMessageOUT = ""
                    GoTo GoBack
                End If
            Else
                Exit Function
            End If
        End If

        'in caso di Scheduling, visto che può partire un SendAgenda che mi inserisce l'eco
        'della Agenda in RxMessageOUT allora io passo direttamente a RxMessage, poi dopo vedo che risposta sia
        If FromScheduling Then
            ' This works as in cmdSET_WTWRemote: the buffer is cut to start at the echo, or the
            ' command is resent while tCount is below 6.
            If InStr(1, RxMessageOUT, CharUsedForComm + "<AIU") > 0 Then
                RxMessageOUT = Mid(RxMessageOUT, InStr(1, RxMessageOUT, CharUsedForComm + "<AIU"))
            Else
                tCount = tCount + 1
                If (tCount >= 6) Then
                Else
                    GoTo GoBack
                End If
            End If
        End If

        'ECHO=CharUsedForComm + "<AIU" & vbCrLf  RISPOSTA=@AIU:00000000*!<cr><lf>
        CheckRx = RxMessageOUT
        ' Five characters are compared, so CharUsedForComm must be one character for the echo test
        ' to succeed.
        If Mid(CheckRx, 1, 5) = CharUsedForComm + "<AIU" Then
            Dim posiinizio As Integer = TAGSIZE
            Dim posiok As Integer = InStr(posiinizio + 1, CheckRx, vbCrLf)
            Dim strRis As String
            If posiok > 0 Then
                strRis = Mid(CheckRx, posiinizio + 1, posiok - posiinizio - 1)
                strCommand = "AIU," & strRis
            Else
                strCommand = ""
            End If
        Else
            strCommand = ""
        End If

        RxMessageOUT = ""
        cmdAIURemote = strCommand
ConnErr:
    End Function

    'VECCHI COMANDI V12
    Private Function cmdAIUWOLD(ByVal strImmobility As String, ByVal strUM As String, Optional ByVal CallingFormName As String = "") As String
        ' Legacy AIU write. strImmobility and strUM are joined with no separator, so their
        ' formatting is left entirely to the caller. Only a reply starting with "AIU:>*!" plus
        ' CRLF gives "AIUWOK"; any other reply gives "AIUWKO".
        On Error GoTo ConnErr
        Dim CheckRx As String
        Dim strCommand As String

        TxMessage = ""
        cmdAIUWOLD = ""

        TxMessage = CharUsedForComm + ">AIU" + strImmobility + strUM

        WriteSerial(CallingFormName)

        If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function

        CheckRx = RxMessage
        If Mid(CheckRx, 1, 9) = "AIU:>*!" & vbCrLf Then
            strCommand = "AIUWOK"
        Else
            strCommand = "AIUWKO"
        End If
        RxMessage = ""
        cmdAIUWOLD = strCommand
ConnErr:
    End Function

    Private Function cmdAIUW(ByVal strImmobility As String, ByVal strUM As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        ' AIU write with the relay or local split. The relay branch accepts the acknowledgement
        ' anywhere in the buffer after the destination id, while the local branch requires it at
        ' the start, as cmdAIUWOLD does.
        On Error GoTo ConnErr
        Dim CheckRx As String
        Dim strCommand As String

        If CallingFormName = "TCPIP" Then
            TxMessage = ""
            cmdAIUW = ""

            ' strImmobility and strUM sit between the command and the closing "*!" with no
            ' separator.
            TxMessage = "C*SNG" + DeviceDestination + CharUsedForComm + ">AIU" + strImmobility + strUM + "*!"

            RxON = True
            WriteSerial(CallingFormName)

            Dim ThreadRicevi As New System.Threading.Thread(AddressOf Me.ricevi)
            ThreadRicevi.Start("*!" & vbCrLf)

            While (RxON)
                System.Windows.Forms.Application.DoEvents()
                ' wait Windows, not me
                System.Threading.Thread.Sleep(200)
            End While

            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function

            CheckRx = RxMessage
            If InStr(CheckRx, "C*SNG" + DeviceDestination + "AIU:>*!") > 0 Then
                strCommand = "AIUWOK"
            Else
                strCommand = "AIUWKO"
            End If
            RxMessage = ""
            cmdAIUW = strCommand
        Else
            TxMessage = ""
            cmdAIUW = ""

            'queste lo stesso
            TxMessage = CharUsedForComm + ">AIU" + strImmobility + strUM

            WriteSerial(CallingFormName)

            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function

            CheckRx = RxMessage
            'queste lo stesso
            If Mid(CheckRx, 1, 9) = "AIU:>*!" & vbCrLf Then
                strCommand = "AIUWOK"
            Else
                strCommand = "AIUWKO"
            End If
            RxMessage = ""
            cmdAIUW = strCommand
        End If
ConnErr:
    End Function


End Class
