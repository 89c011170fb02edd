' Reads and writes alert-related settings on a device, either through a link whose CommType is
' "TCPIP" or through any other CommType, which the comments call the serial port. Each setting has
' a Get method returning text and a Set method returning a Boolean. Both go through the cmd*
' helpers and check the reply's leading tag; a Set succeeds only if the reply starts with its tag
' followed by "WOK". Every method is guarded by the shared Busy flag: it is set before any traffic
' and cleared afterwards or in the Catch. The SMS alert texts are split across two commands, VRS
' and VRA, which are always read or written in that order.
#Region "Option"
Option Strict Off
Option Explicit On
#End Region

Partial Public Class NaNoProtocol
    Implements _NaNoProtocol

#Region "Dimensioni"
#End Region

#Region "Rings before Calling New Number"

    ''' <summary>
    ''' Gets the reply of cmdTTV and returns everything from its fifth character on. The fourth
    ''' character is skipped as a separator, so "TTV" plus any one character plus "4" gives "4". A
    ''' reply not starting with "TTV" gives "ERROR". The empty default is returned when Busy was
    ''' already True, or when an exception exits through the Catch.
    ''' </summary>
    Private Function privGetRingsBeforeNextNo(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String ' As _DataGPRSGSM
        Dim strCommand As String = ""
        privGetRingsBeforeNextNo = ""

        ' No retry happens despite the comment: if Busy is True the whole block is skipped and the
        ' caller gets the empty default at once.
        Try
            'Try until busy
            If Busy = False Then
                'Busy
                Busy = True

                'Check for TCPIP or Serial Port
                If CommType = "TCPIP" Then
                    'Command
                    strCommand = cmdTTV(CommType, DeviceDestination, DeviceSource)

                    'Control
                    If Mid(strCommand, 1, 3) = "TTV" Then
                        'If correct
                        privGetRingsBeforeNextNo = Mid(strCommand, 5)
                    Else
                        'If error
                        privGetRingsBeforeNextNo = "ERROR"
                    End If
                Else
                    'Command
                    strCommand = cmdTTV(CommType, "", "")

                    'Control
                    If Mid(strCommand, 1, 3) = "TTV" Then
                        'If correct
                        privGetRingsBeforeNextNo = Mid(strCommand, 5)
                    Else
                        'If error
                        privGetRingsBeforeNextNo = "ERROR"
                    End If
                End If

                'Not Busy
                Busy = False
            End If

        Catch ex As Exception
            'Not Busy
            Busy = False

            'Show error ?
            If boolShowError = True Then : MsgBox(ex.Message) : End If

            'Exit
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Sends intRings through cmdTTVW without any range check. It returns True only when the reply
    ''' starts with "TTVWOK". It stays False when Busy was already set, on any other reply, or after
    ''' an exception.
    ''' </summary>
    Private Function privSetRingsBeforeNextNo(ByVal intRings As Integer, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean
        Dim strCommand As String = ""
        privSetRingsBeforeNextNo = False

        Try
            'Try until busy
            If Busy = False Then
                'Busy
                Busy = True

                'Check for TCPIP or Serial Port
                If CommType = "TCPIP" Then
                    'Command
                    strCommand = cmdTTVW(intRings, CommType, DeviceDestination, DeviceSource)

                    'Control
                    If Mid(strCommand, 1, 6) = "TTVWOK" Then
                        'If correct
                        privSetRingsBeforeNextNo = True
                    End If
                Else
                    'Command
                    strCommand = cmdTTVW(intRings, CommType, "", "")

                    'Control
                    If Mid(strCommand, 1, 6) = "TTVWOK" Then
                        'If correct
                        privSetRingsBeforeNextNo = True
                    End If
                End If

                'Not Busy
                Busy = False
            End If

        Catch ex As Exception
            'Not Busy
            Busy = False

            'Show error ?
            If boolShowError = True Then : MsgBox(ex.Message) : End If

            'Exit
            Exit Function
        End Try
    End Function

#End Region

#Region "Number of Alerts retry"

    ''' <summary>
    ''' Reads the retry count via cmdHMT and returns exactly three characters starting at position 5
    ''' of the reply. A reply without the "HMT" tag gives "ERROR", and a skipped or failed call
    ''' leaves "".
    ''' </summary>
    Private Function privGetAlertsRetriesNo(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        Dim strCommand As String = ""
        privGetAlertsRetriesNo = ""

        Try
            'Try until busy
            If Busy = False Then
                'Busy
                Busy = True

                'Check for TCPIP or Serial Port
                If CommType = "TCPIP" Then
                    'Command
                    strCommand = cmdHMT(CommType, DeviceDestination, DeviceSource)

                    'Control
                    If Mid(strCommand, 1, 3) = "HMT" Then
                        'If correct
                        If Mid(strCommand, 5, 3) <> "255" Then
                            ' Characters 5 to 7 are taken as they are, so a reply carrying "003"
                            ' returns "003" with its leading zeros.
                            privGetAlertsRetriesNo = Mid(strCommand, 5, 3)
                        Else
                            ' The raw value "255" is reported as "0", mirroring
                            ' privSetAlertsRetriesNo, which sends 255 when asked for 0.
                            privGetAlertsRetriesNo = "0"
                        End If
                    Else
                        'If error
                        privGetAlertsRetriesNo = "ERROR"
                    End If
                Else
                    'Command
                    strCommand = cmdHMT(CommType, "", "")

                    'Control
                    If Mid(strCommand, 1, 3) = "HMT" Then
                        'If correct
                        If Mid(strCommand, 5, 3) <> "255" Then
                            privGetAlertsRetriesNo = Mid(strCommand, 5, 3)
                        Else
                            privGetAlertsRetriesNo = "0"
                        End If
                    Else
                        'If error
                        privGetAlertsRetriesNo = "ERROR"
                    End If
                End If

                'Not Busy
                Busy = False
            End If

        Catch ex As Exception
            'Not Busy
            Busy = False

            'Show error ?
            If boolShowError = True Then : MsgBox(ex.Message) : End If

            'Exit
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Writes the retry count via cmdHMTW and returns True only for a reply starting with "HMTWOK".
    ''' Apart from the 0 case, the value is passed through without a range check.
    ''' </summary>
    Private Function privSetAlertsRetriesNo(ByVal intRetries As Integer, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean
        Dim strCommand As String = ""
        privSetAlertsRetriesNo = False

        Try
            'Try until busy
            If Busy = False Then
                'Busy
                Busy = True

                'Check for TCPIP or Serial Port
                If CommType = "TCPIP" Then
                    '0 = 255
                    If intRetries = 0 Then
                        ' 0 is sent as 255, so a later privGetAlertsRetriesNo reads "255" and
                        ' turns it back into "0". Both branches apply this same mapping.
                        intRetries = 255
                    End If

                    'Command
                    strCommand = cmdHMTW(intRetries, CommType, DeviceDestination, DeviceSource)

                    'Control
                    If Mid(strCommand, 1, 6) = "HMTWOK" Then
                        'If correct
                        privSetAlertsRetriesNo = True
                    End If
                Else
                    '0 = 255
                    If intRetries = 0 Then
                        intRetries = 255
                    End If

                    'Command
                    strCommand = cmdHMTW(intRetries, CommType, "", "")

                    'Control
                    If Mid(strCommand, 1, 6) = "HMTWOK" Then
                        'If correct
                        privSetAlertsRetriesNo = True
                    End If
                End If

                'Not Busy
                Busy = False
            End If

        Catch ex As Exception
            'Not Busy
            Busy = False

            'Show error ?
            If boolShowError = True Then : MsgBox(ex.Message) : End If

            'Exit
            Exit Function
        End Try
    End Function

#End Region

#Region "SMS Alert Settings"

    ''' <summary>
    ''' Decodes the AST reply into comma-separated words. strDataRx is the reply after its first
    ''' four characters. Its character 5 selects the mode, and in text mode characters 7 and 8
    ''' select the link and last-points options. Character 6 is not read. Server mode yields
    ''' "SERVERMODE,," and text mode yields e.g. "TEXTMODE,NO GOOGLE LINK,WITH LAST POINTS", so both
    ''' have three comma-separated fields. A reply without the "AST" tag gives "ERROR".
    ''' </summary>
    Private Function privGetSMSAlertsSettings(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String 'As _DataGPRSGSM
        Dim strCommand As String = ""
        Dim strDataRx As String = ""
        Dim strData As String = ""
        privGetSMSAlertsSettings = ""

        Try
            'Try until busy
            If Busy = False Then
                'Busy
                Busy = True

                'Check for TCPIP or Serial Port
                If CommType = "TCPIP" Then
                    'Command
                    strCommand = cmdAST(CommType, DeviceDestination, DeviceSource)

                    'Control
                    If Mid(strCommand, 1, 3) = "AST" Then
                        'If correct
                        strDataRx = Mid(strCommand, 5)

                        'Byte 1
                        If Mid(strDataRx, 5, 1) = "1" Then
                            '1
                            'Server mode
                            strData = "SERVERMODE,,"
                        ElseIf Mid(strDataRx, 5, 1) = "0" Then
                            '0
                            'Text Mode
                            strData = "TEXTMODE,"

                            'Byte 3
                            If Mid(strDataRx, 7, 1) = "1" Then
                                '1
                                'With Google Link
                                strData = strData + "WITH GOOGLE LINK,"
                            ElseIf Mid(strDataRx, 7, 1) = "0" Then
                                '0
                                'No Google Link
                                strData = strData + "NO GOOGLE LINK,"
                            End If

                            'Byte 4
                            If Mid(strDataRx, 8, 1) = "1" Then
                                '1
                                'With last points
                                strData = strData + "WITH LAST POINTS"
                            ElseIf Mid(strDataRx, 8, 1) = "0" Then
                                '0
                                'No last points
                                strData = strData + "NO LAST POINTS"
                            End If
                        End If

                        ' If character 5 is neither "1" nor "0", strData is still empty and an
                        ' empty string is returned even though the tag matched. The same holds in
                        ' text mode when characters 7 or 8 are neither digit: that word is simply
                        ' missing.
                        privGetSMSAlertsSettings = strData
                    Else
                        'If error
                        privGetSMSAlertsSettings = "ERROR"
                    End If
                Else
                    'Command
                    strCommand = cmdAST(CommType, "", "")

                    'Control
                    If Mid(strCommand, 1, 3) = "AST" Then
                        'If correct
                        strDataRx = Mid(strCommand, 5)

                        'Byte 1
                        If Mid(strDataRx, 5, 1) = "1" Then
                            '1
                            'Server mode
                            strData = "SERVERMODE,,"
                        ElseIf Mid(strDataRx, 5, 1) = "0" Then
                            '0
                            'Text Mode
                            strData = "TEXTMODE,"

                            'Byte 3
                            If Mid(strDataRx, 7, 1) = "1" Then
                                '1
                                'With Google Link
                                strData = strData + "WITH GOOGLE LINK,"
                            ElseIf Mid(strDataRx, 7, 1) = "0" Then
                                '0
                                'No Google Link
                                strData = strData + "NO GOOGLE LINK,"
                            End If

                            'Byte 4
                            If Mid(strDataRx, 8, 1) = "1" Then
                                '1
                                'With last points
                                strData = strData + "WITH LAST POINTS"
                            ElseIf Mid(strDataRx, 8, 1) = "0" Then
                                '0
                                'No last points
                                strData = strData + "NO LAST POINTS"
                            End If
                        End If

                        ' Same decoding as the TCPIP branch; only the device addresses passed to
                        ' cmdAST differ.
                        privGetSMSAlertsSettings = strData
                    Else
                        'If error
                        privGetSMSAlertsSettings = "ERROR"
                    End If
                End If

                'Not Busy
                Busy = False
            End If

        Catch ex As Exception
            'Not Busy
            Busy = False

            'Show error ?
            If boolShowError = True Then : MsgBox(ex.Message) : End If

            'Exit
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Builds the eight-character AST payload and sends it with cmdASTW. Characters 1 to 4 are
    ''' always "0000". Character 5 is the mode, and characters 7 and 8 are the two options, which is
    ''' the layout privGetSMSAlertsSettings reads back. The method returns True only for a reply
    ''' starting with "ASTWOK".
    ''' </summary>
    Private Function privSetSMSAlertsSettings(ByVal boolServerMode As Boolean, ByVal boolWithGoogleLink As Boolean, ByVal boolWithLastPoints As Boolean, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean
        Dim strCommand As String = ""
        Dim strData As String = ""
        privSetSMSAlertsSettings = False

        Try
            'Try until busy
            If Busy = False Then
                'Busy
                Busy = True

                'Check for TCPIP or Serial Port
                If CommType = "TCPIP" Then
                    ' Fixed prefix that takes the first four positions, so the mode lands at
                    ' position 5.
                    strData = "0000"

                    'Server Mode
                    If boolServerMode = True Then
                        ' In server mode both option flags are ignored and positions 6 to 8 are
                        ' written as "000". For example, (True, True, True) sends "00001000".
                        strData = strData + "1000"
                    Else
                        ' Text mode puts "0" at position 5 and "1" at position 6 before the two
                        ' option digits. For example, (False, True, False) sends "00000110", which
                        ' reads back as "TEXTMODE,WITH GOOGLE LINK,NO LAST POINTS".
                        strData = strData + "01"

                        'With Google link
                        If boolWithGoogleLink = True Then
                            strData = strData + "1"
                        Else
                            strData = strData + "0"
                        End If

                        'With last points
                        If boolWithLastPoints = True Then
                            strData = strData + "1"
                        Else
                            strData = strData + "0"
                        End If
                    End If

                    'Command
                    strCommand = cmdASTW(strData, CommType, DeviceDestination, DeviceSource)

                    'Control
                    If Mid(strCommand, 1, 6) = "ASTWOK" Then
                        'If correct
                        privSetSMSAlertsSettings = True
                    End If
                Else
                    ' The same payload layout as the TCPIP branch, so both links encode the flags
                    ' identically.
                    strData = "0000"

                    'Server Mode
                    If boolServerMode = True Then
                        strData = strData + "1000"
                    Else
                        strData = strData + "01"

                        'With Google link
                        If boolWithGoogleLink = True Then
                            strData = strData + "1"
                        Else
                            strData = strData + "0"
                        End If

                        'With last points
                        If boolWithLastPoints = True Then
                            strData = strData + "1"
                        Else
                            strData = strData + "0"
                        End If
                    End If

                    'Command
                    strCommand = cmdASTW(strData, CommType, "", "")

                    'Control
                    If Mid(strCommand, 1, 6) = "ASTWOK" Then
                        'If correct
                        privSetSMSAlertsSettings = True
                    End If
                End If

                'Not Busy
                Busy = False
            End If

        Catch ex As Exception
            'Not Busy
            Busy = False

            'Show error ?
            If boolShowError = True Then : MsgBox(ex.Message) : End If

            'Exit
            Exit Function
        End Try
    End Function

#End Region

#Region "SMS Alert Line Settings"

    ''' <summary>
    ''' Reads the three VRS texts and then the VRA texts, joining them with commas. On TCPIP it
    ''' builds and sends raw messages itself and waits for the receive thread. On other links it
    ''' uses cmdVRS/cmdVRA and parses by firmware version. Despite the full string built here, the
    ''' method finally returns only the fourth comma field, or the whole string when there are fewer
    ''' than four fields.
    ''' </summary>
    Private Function privGetSMSAlertsText(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String 'As _DataGPRSGSM
        Dim strCommand As String = ""
        Dim strData As String = ""
        Dim strMovement As String = ""
        Dim strPanic As String = ""
        Dim strVerticality As String = ""
        Dim strMovement1 As String = ""
        Dim strVerticality1 As String = ""
        Dim strPanic1 As String = ""
        Dim strData1 As String = ""
        Dim strDeviceFw As String
        Dim intFWMajorVersion As String

        privGetSMSAlertsText = ""

        Try
            'Try until busy
            If Busy = False Then
                'Busy
                Busy = True

                'Check for TCPIP or Serial Port
                If CommType = "TCPIP" Then
                    'Command
                    Dim strDataArray() As String = Nothing

                    ' This inner Try turns any failure of the TCPIP exchange into "ERROR", such as
                    ' a reply with fewer than three tab-separated fields. Such failures never
                    ' reach the outer Catch, so no message box is shown for them.
                    Try
                        'Clear
                        TxMessage = ""

                        'VRS Read, from 0 to 2
                        TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<VRS" & "*!"
                        ' RxON must be True before the send, because the wait loop below only ends
                        ' once it turns False. This method never clears it itself.
                        RxON = True
                        WriteSerial(CommType)

                        'Wait response, max 10 seconds
                        Dim t1 As New Threading.Thread(AddressOf ricevi)
                        ' The receive routine runs on its own thread and gets the expected end
                        ' marker as its argument, while this thread keeps the UI alive.
                        t1.Start("*!" & vbCrLf)

                        ' Busy-waits in 200 ms steps, pumping Windows messages so the form stays
                        ' responsive. There is no time limit in this loop itself.
                        Do Until RxON = False
                            System.Windows.Forms.Application.DoEvents()
                            System.Threading.Thread.Sleep(200)
                        Loop

                        ' The reply must contain the "VRS:" marker; an empty or unrelated reply
                        ' gives "ERROR".
                        If RxMessage <> "" And RxMessage.Contains("VRS:") Then
                            Dim strIndex As Integer

                            'Response index
                            strIndex = RxMessage.IndexOf("VRS:")

                            ' IndexOf never returns below -1, and the Contains check above already
                            ' guarantees a match, so this condition always holds here.
                            If strIndex > -1 Then
                                'VRS Change Value Index if is different than 4
                                strIndex = strIndex + 4

                                'Get value
                                strDataArray = RxMessage.Split(vbTab)
                                ' The marker offset counts from the start of the whole reply, but
                                ' it is applied to the first tab-separated field. This works
                                ' because the marker lies in that field. For example,
                                ' "VRS:A<tab>B<tab>C" gives index 0+4, so the result is "A,B,C".
                                privGetSMSAlertsText = strDataArray(0).Substring(strIndex) + "," + strDataArray(1) + "," + strDataArray(2)

                                'Clear
                                TxMessage = ""
                                ' Both buffers are cleared so the VRA check below cannot match
                                ' text left over from the VRS reply.
                                RxMessage = ""

                                'VRA Read, from 3 to 5
                                TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<VRA" & "*!"
                                ' The same handshake as the VRS request: RxON is raised before
                                ' sending, and a second receive thread is started for the VRA
                                ' reply.
                                RxON = True
                                WriteSerial(CommType)

                                'Wait response, max 10 seconds
                                Dim t2 As New Threading.Thread(AddressOf ricevi)
                                t2.Start("*!" & vbCrLf)

                                Do Until RxON = False
                                    System.Windows.Forms.Application.DoEvents()
                                    System.Threading.Thread.Sleep(200)
                                Loop

                                ' The VRA reply needs its own "VRA:" marker; without it the VRS
                                ' result collected so far is replaced by "ERROR".
                                If RxMessage <> "" And RxMessage.Contains("VRA:") Then
                                    strDataArray = Nothing

                                    'Response index
                                    strIndex = RxMessage.IndexOf("VRA:")

                                    If strIndex > -1 Then
                                        'VRA Change Value Index if is different than 4
                                        strIndex = strIndex + 4

                                        'Get value
                                        strDataArray = RxMessage.Split(vbTab)
                                        ' Appends the first three VRA fields, giving six
                                        ' comma-separated fields in all. The fourth field, which
                                        ' this method finally returns, is therefore the first VRA
                                        ' text.
                                        privGetSMSAlertsText = privGetSMSAlertsText + "," + strDataArray(0).Substring(strIndex) + "," + strDataArray(1) + "," + strDataArray(2)
                                    Else
                                        'If error
                                        privGetSMSAlertsText = "ERROR"
                                    End If
                                Else
                                    'If error
                                    privGetSMSAlertsText = "ERROR"
                                End If
                            Else
                                'If error
                                privGetSMSAlertsText = "ERROR"
                            End If
                        Else
                            'If error
                            privGetSMSAlertsText = "ERROR"
                        End If
                    Catch ex As Exception
                        'If error
                        privGetSMSAlertsText = "ERROR"
                    End Try

                    'Not Busy
                    Busy = False
                Else
                    'Command
                    strDeviceFw = ""
                    ' The serial path first needs the firmware number, because older and newer
                    ' firmware return the VRS/VRA texts in different layouts.
                    intFWMajorVersion = 0

                    'Copy data
                    If privDeviceFw = "" Then
                        'Get
                        strDeviceFw = cmdVER(CommType, True, "", "")
                    Else
                        ' A cached version string gets " ->" appended so the parsing below finds
                        ' the same end marker that the cmdVER reply is expected to carry.
                        strDeviceFw = privDeviceFw & " ->"
                    End If

                    'Analyze FW Version
                    If strDeviceFw <> "" Then
                        ' The parse keeps the text between the second dot and " ->" and drops its
                        ' dots. For example, "ab.cd.2.3.5 ->" has dots at 3 and 6 and the marker
                        ' at 12, so Mid(s, 7, 5) is "2.3.5", which becomes "235".
                        Dim intIndexPointFirst As Integer = InStr(strDeviceFw, ".")

                        ' With no dot at all the string is left unchanged and is later passed to
                        ' CInt as it is.
                        If intIndexPointFirst > 0 Then
                            Dim intIndexPointSeconds As Integer = InStr(intIndexPointFirst + 1, strDeviceFw, ".")
                            If intIndexPointSeconds > 0 Then
                                ' This search starts after the second dot, so any dots before it
                                ' in the string do not matter.
                                Dim intIndexPointThird As Integer = InStr(intIndexPointSeconds + 1, strDeviceFw, " ->")
                                strDeviceFw = Mid(strDeviceFw, intIndexPointSeconds + 1, intIndexPointThird - intIndexPointSeconds - 1)
                                strDeviceFw = Replace(strDeviceFw, ".", "")
                            Else
                                'If error
                                privGetSMSAlertsText = "ERROR"

                                'Timeout control
                                Busy = False

                                'Exit
                                Exit Try
                            End If
                        End If
                    Else
                        'If error
                        privGetSMSAlertsText = "ERROR"

                        'Timeout control
                        Busy = False

                        'Exit
                        Exit Try
                    End If

                    'Command
                    strData = cmdVRS(CommType, "", "")

                    'Control
                    If Mid(strData, 1, 4) = "VRS," Then
                        'From FW 2.3.5 up
                        If CInt(strDeviceFw) >= CnstIntFwNewVersion Then
                            'Verifica che sia una risposta corretta (VRS) e che contenga solo i caratteri previsti
                            Dim k1 As Integer
                            ' Newer firmware sends tab-separated texts. Every character from
                            ' position 5 on that is neither a tab nor in matrGoodSMSChar
                            ' (case-sensitive) becomes a space. Each replacement keeps the length
                            ' the same, so k1 stays aligned with the string.
                            For k1 = 5 To Len(strData)
                                If Mid(strData, k1, 1) <> vbTab And InStr(matrGoodSMSChar, Mid(strData, k1, 1), CompareMethod.Binary) = 0 Then
                                    'Se il carattere non rientra nel range ammesso lo sostituisco con uno spazio
                                    strData = Mid(strData, 1, k1 - 1) & " " & Mid(strData, k1 + 1)
                                End If
                            Next

                            'Inizializzo il testo
                            strMovement = ""
                            strVerticality = ""
                            strPanic = ""

                            'Split the data
                            Dim strDataArray As String() = Split(Mid(strData, 5), vbTab)

                            'MOVE 160 CHARS
                            Try
                                ' Each field is read in its own Try, so a reply with fewer than
                                ' three tab fields leaves the missing texts empty instead of
                                ' failing the whole read.
                                strMovement = strDataArray(0)
                            Catch ex As Exception
                                'Exit for error control
                                System.Windows.Forms.Application.DoEvents()
                            End Try

                            'VERTICALITY 160 CHARS
                            Try
                                strVerticality = strDataArray(1)
                            Catch ex As Exception
                                'Exit for error control
                                System.Windows.Forms.Application.DoEvents()
                            End Try

                            'PANIC 160 CHARS
                            Try
                                strPanic = strDataArray(2)
                            Catch ex As Exception
                                'Exit for error control
                                System.Windows.Forms.Application.DoEvents()
                            End Try
                        Else
                            'Verifica che sia una risposta corretta (VRS) e che contenga solo i caratteri previsti
                            Dim k1 As Integer
                            ' Older firmware uses three fixed 160-character blocks starting at
                            ' positions 5, 165 and 325. Positions past the end of a shorter reply
                            ' give an empty Mid. InStr with an empty search string returns 1, so
                            ' those positions cause no replacement.
                            For k1 = 5 To 485
                                If InStr(matrGoodSMSChar, Mid(strData, k1, 1), CompareMethod.Binary) = 0 Then
                                    'Se il carattere non rientra nel range ammesso lo sostituisco con uno spazio
                                    strData = Mid(strData, 1, k1 - 1) & " " & Mid(strData, k1 + 1)
                                End If
                            Next

                            'Inizializzo il testo
                            strMovement = Trim(Mid(strData, 5, 160))
                            ' Each block starts 160 characters after the previous one (5+160=165,
                            ' 165+160=325), and Trim removes the padding.
                            strVerticality = Trim(Mid(strData, 165, 160))
                            strPanic = Trim(Mid(strData, 325, 160))
                        End If

                        'Command
                        strData = cmdVRA(CommType, "", "")

                        'Control
                        If Mid(strData, 1, 4) = "VRA," Then
                            'From FW 2.3.5 up
                            If CInt(strDeviceFw) >= CnstIntFwNewVersion Then
                                'Verifica che sia una risposta corretta (VRS) e che contenga solo i caratteri previsti
                                Dim k1 As Integer
                                ' Same filtering and splitting as for VRS, applied to the VRA
                                ' reply.
                                For k1 = 5 To Len(strData)
                                    If Mid(strData, k1, 1) <> vbTab And InStr(matrGoodSMSChar, Mid(strData, k1, 1), CompareMethod.Binary) = 0 Then
                                        'Se il carattere non rientra nel range ammesso lo sostituisco con uno spazio
                                        strData = Mid(strData, 1, k1 - 1) & " " & Mid(strData, k1 + 1)
                                    End If
                                Next

                                'Inizializzo il testo
                                strMovement1 = ""
                                strVerticality1 = ""
                                strPanic1 = ""

                                'Split the data
                                Dim strDataArray As String() = Split(Mid(strData, 5), vbTab)

                                'BATTERY MOVE 160 CHARS
                                Try
                                    strMovement1 = strDataArray(0)
                                Catch ex As Exception
                                    'Exit for error control
                                    System.Windows.Forms.Application.DoEvents()
                                End Try

                                'BATTERY VERTICALITY 160 CHARS
                                Try
                                    strVerticality1 = strDataArray(1)
                                Catch ex As Exception
                                    'Exit for error control
                                    System.Windows.Forms.Application.DoEvents()
                                End Try

                                'BATTERY PANIC 160 CHARS
                                Try
                                    strPanic1 = strDataArray(2)
                                Catch ex As Exception
                                    'Exit for error control
                                    System.Windows.Forms.Application.DoEvents()
                                End Try
                            Else
                                'Verifica che sia una risposta corretta (VRS) e che contenga solo i caratteri previsti
                                Dim k1 As Integer
                                ' Same fixed-block layout as the older VRS reply.
                                For k1 = 5 To 485
                                    If InStr(matrGoodSMSChar, Mid(strData, k1, 1), CompareMethod.Binary) = 0 Then
                                        'Se il carattere non rientra nel range ammesso lo sostituisco con uno spazio
                                        strData = Mid(strData, 1, k1 - 1) & " " & Mid(strData, k1 + 1)
                                    End If
                                Next

                                'Inizializzo il testo
                                strMovement1 = Trim(Mid(strData, 5, 160))
                                strVerticality1 = Trim(Mid(strData, 165, 160))
                                strPanic1 = Trim(Mid(strData, 325, 160))
                            End If

                            'Return VRS texts and the first VRA text
                            privGetSMSAlertsText = Trim(strMovement) & "," & Trim(strVerticality) & "," & Trim(strPanic) & "," & Trim(strMovement1)
                        Else
                            'If error
                            privGetSMSAlertsText = "ERROR"
                        End If
                    Else
                        'If error
                        privGetSMSAlertsText = "ERROR"
                    End If

                    'Not Busy
                    Busy = False
                End If
            End If

        Catch ex As Exception
            'Not Busy
            Busy = False

            'Show error ?
            If boolShowError = True Then : MsgBox(ex.Message) : End If
        End Try

        'Return all VRS/VRA
        Dim strArray() As String = privGetSMSAlertsText.Split(",")

        'Default return
        If strArray.Length >= 4 Then
            ' With both VRS and VRA read, index 3 is the first VRA text. A comma inside any text
            ' adds fields and shifts this index.
            Return strArray(3)
        Else
            ' Results with fewer than four fields come back whole, including "ERROR" and the empty
            ' default.
            Return privGetSMSAlertsText
        End If
    End Function

    ''' <summary>
    ''' Writes the three VRS texts and then the battery text as the first VRA text, leaving the
    ''' other two VRA lines blank. The VRA write happens only after the VRS write is acknowledged.
    ''' The method returns True only when both steps succeed.
    ''' </summary>
    Private Function privSetSMSAlertsText(ByVal strMovement As String, ByVal strVerticality As String, ByVal strPanic As String, ByVal strBattery As String, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean
        Dim strCommand As String = ""
        Dim strData As String = ""
        privSetSMSAlertsText = False

        Try
            'Try until busy
            If Busy = False Then
                'Busy
                Busy = True

                'Check for TCPIP or Serial Port
                If CommType = "TCPIP" Then
                    'Tab char
                    Dim ascTab As Char = vbTab
                    ' Padding this empty string yields 160 tab characters, i.e. a blank VRA line.
                    Dim strNullLine As String = ""

                    'VRS Write, from 0 to 2
                    Try
                        'Clear
                        TxMessage = ""

                        'VRS Set
                        If CommType = "TCPIP" Then
                            'Tx
                            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">VRS" & strMovement.PadRight(160, ascTab) & strVerticality.PadRight(160, ascTab) & strPanic.PadRight(160, ascTab) & "*!"
                            ' Raised before sending so the wait loop below blocks until the
                            ' receive side lowers it again.
                            RxON = True
                        Else
                            'Tx
                            TxMessage = CharUsedForComm & ">VRS" & strMovement.PadRight(160, ascTab) & strVerticality.PadRight(160, ascTab) & strPanic.PadRight(160, ascTab) & "*!"
                        End If
                        WriteSerial(CommType)

                        If CommType = "TCPIP" Then
                            'Wait response, max 10 seconds
                            Dim t1 As New Threading.Thread(AddressOf ricevi)
                            ' The receive thread gets the expected end marker, as in
                            ' privGetSMSAlertsText. The wait loop here uses 400 ms steps.
                            t1.Start("*!" & vbCrLf)

                            Do Until RxON = False
                                System.Windows.Forms.Application.DoEvents()
                                System.Threading.Thread.Sleep(400)
                            Loop
                        End If

                        'If correct
                        privSetSMSAlertsText = False

                        'VRS Set index
                        If RxMessage.Contains("VRS:>*!") Then
                            'Clear
                            RxMessage = ""
                            ' Both buffers are cleared so the VRA acknowledgement check cannot
                            ' match the earlier VRS reply.
                            TxMessage = ""

                            'VRA Write, from 3 to 5
                            If CommType = "TCPIP" Then
                                'Tx
                                TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">VRA" & strBattery.PadRight(160, ascTab) & strNullLine.PadRight(160, ascTab) & strNullLine.PadRight(160, ascTab) & "*!"
                                ' Raised again for the second exchange so the following wait loop
                                ' blocks until the VRA reply arrives.
                                RxON = True
                            Else
                                'Tx
                                TxMessage = CharUsedForComm & ">VRA" & strBattery.PadRight(160, ascTab) & strNullLine.PadRight(160, ascTab) & strNullLine.PadRight(160, ascTab) & "*!"
                            End If
                            WriteSerial(CommType)

                            If CommType = "TCPIP" Then
                                'Wait response, max 10 seconds
                                Dim t2 As New Threading.Thread(AddressOf ricevi)
                                t2.Start("*!" & vbCrLf)

                                Do Until RxON = False
                                    System.Windows.Forms.Application.DoEvents()
                                    System.Threading.Thread.Sleep(400)
                                Loop
                            End If

                            ' Only an explicit "VRA:>*!" acknowledgement makes the method return
                            ' True.
                            If RxMessage.Contains("VRA:>*!") Then
                                'If correct
                                privSetSMSAlertsText = True
                            End If
                        End If

                        'Exit if error
                        Exit Try
                    Catch ex As Exception
                        'If error
                        privSetSMSAlertsText = False

                        'Exit if error
                        Exit Try
                    End Try
                Else
                    'Command to Serial Port
                    strData = cmdVRSW(strMovement, strVerticality, strPanic, CommType, "", "")

                    'Control
                    If Mid(strData, 1, 6) = "VRSWOK" Then
                        'VRA with filtered null line/s
                        strData = cmdVRAW(strBattery, "", "", CommType, "", "")

                        'Control
                        If Mid(strData, 1, 6) = "VRAWOK" Then
                            'If correct
                            privSetSMSAlertsText = True
                        End If
                    End If
                End If

                'Not Busy
                Busy = False
            End If

        Catch ex As Exception
            'Not Busy
            Busy = False

            'Show error ?
            If boolShowError = True Then : MsgBox(ex.Message) : End If

            'Exit
            Exit Function
        End Try
    End Function

#End Region

End Class
