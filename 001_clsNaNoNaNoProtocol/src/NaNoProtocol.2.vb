' Public entry points of NaNoProtocol, plus helpers for serial streaming, translated messages and
' hashing. Most public methods check CommType: for "TCPIP" they pass the shared TCPIPDestSerialNo
' and TCPIPMySerialNo to a private worker, and for any other link they pass empty strings. A few
' methods refuse on one of the two links and return False, "ERROR" or "N/A" without calling a
' worker. UseSerialCOMStreaming opens or closes LocalSerialPort when its value is read, and the
' SerialCOMStreaming members read the collected _lstCOMStreaming entries. TrString looks up
' numbered message keys in a language INI file through IniRead and IniWrite, and the two hash
' helpers turn text into MD5 digests in different encodings.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO
Imports System.Net.Sockets
Imports System.IO.Ports
Imports System.Data.OleDb
Imports System.Security.Cryptography

Partial Public Class NaNoProtocol
    Implements _NaNoProtocol



#Region "Test Functions"
    ''' <summary>
    ''' Sends a raw command through privSendCommand. The two serial numbers go to the worker only on
    ''' a TCPIP link, so a serial-link caller has no addressing to set up.
    ''' </summary>
    Public Function SendCommand(ByVal strCommand As String) As String Implements _NaNoProtocol.SendCommand
        If CommType = "TCPIP" Then
            SendCommand = privSendCommand(strCommand, TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            ' Empty strings stand for "no addressing" and are what every non-TCPIP branch in this
            ' class passes.
            SendCommand = privSendCommand(strCommand, "", "")
        End If


    End Function

    ''' <summary>
    ''' On any link other than TCPIP this returns False without sending anything, and strResponse
    ''' keeps whatever the caller passed in. Only the TCPIP path can fill it through
    ''' privServiceCommand.
    ''' </summary>
    Public Function ServiceCommand(ByVal strCommand As String, ByRef strResponse As String) As Boolean Implements _NaNoProtocol.ServiceCommand
        If CommType = "TCPIP" Then
            ServiceCommand = privServiceCommand(strCommand, strResponse, TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            ServiceCommand = False
        End If
    End Function


#End Region

    ''' <summary>
    ''' The dump is produced by privMakeDumpFile and its string result is returned unchanged.
    ''' IsMakingDump and StopTheDump are the members that check on or halt it.
    ''' </summary>
    Public Function MakeDumpFile(ByVal strDumpFileName As String) As String Implements _NaNoProtocol.MakeDumpFile
        If CommType = "TCPIP" Then
            MakeDumpFile = privMakeDumpFile(strDumpFileName, TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            MakeDumpFile = privMakeDumpFile(strDumpFileName, "", "")
        End If
    End Function

    ''' <summary>
    ''' Works only with two local file paths, so unlike its neighbours it ignores CommType and
    ''' passes no serial numbers.
    ''' </summary>
    Public Function OpenDumpFile(ByVal strSourceDumpFileNameWithPath As String, ByVal strDestinationDumpFileNameWithPath As String) As String Implements _NaNoProtocol.OpenDumpFile
        OpenDumpFile = privOpenBKPFromDumpFile(strSourceDumpFileNameWithPath, strDestinationDumpFileNameWithPath)
    End Function
    Public Function ReadingsRestore(ByVal intReadingsNoToRestore As Integer) As Boolean Implements _NaNoProtocol.ReadingsRestore
        If CommType = "TCPIP" Then
            ReadingsRestore = privReadingsRestore(intReadingsNoToRestore, TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            ReadingsRestore = privReadingsRestore(intReadingsNoToRestore, "", "")
        End If

    End Function

    ''' <summary>
    ''' On a non-TCPIP link the strFWVersion argument is dropped and an empty string is passed in
    ''' its place, so a firmware version given by the caller has effect only over TCPIP.
    ''' </summary>
    Public Function GetBackUpEvents(Optional ByVal strFWVersion As String = "") As String Implements _NaNoProtocol.GetBackUpEvents
        If CommType = "TCPIP" Then
            GetBackUpEvents = privGetBackUpEvents(TCPIPDestSerialNo, TCPIPMySerialNo, strFWVersion)
        Else
            GetBackUpEvents = privGetBackUpEvents("", "", "")
        End If

    End Function
    ''' <summary>
    ''' This and the next four members are plain pass-throughs to their private counterparts and
    ''' read no connection state here.
    ''' </summary>
    Public Function IsMakingDump() As Boolean Implements _NaNoProtocol.IsMakingDump
        IsMakingDump = privIsMakingDump()
    End Function
    Public Function IsBusy() As Boolean Implements _NaNoProtocol.IsBusy
        IsBusy = privIsBusy()
    End Function
    Public Function StopTheDump() As Boolean Implements _NaNoProtocol.StopTheDump
        StopTheDump = privStopTheDump()
    End Function
    Public Function IsTxON() As Boolean Implements _NaNoProtocol.IsTxON
        IsTxON = privIsTxON()
    End Function
    Public Function IsRxON() As Boolean Implements _NaNoProtocol.IsRxON
        IsRxON = privIsRxON()
    End Function

    Public Function GetLastGPSPositions(ByVal NumToFind As Integer) As String Implements _NaNoProtocol.GetLastGPSPositions
        If CommType = "TCPIP" Then
            GetLastGPSPositions = privGetLastGPSPositions(NumToFind, TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            GetLastGPSPositions = privGetLastGPSPositions(NumToFind, "", "")
        End If
    End Function
    ''' <summary>
    ''' Reuses privGetLastGPSPositions with a count of 1 rather than a separate worker, so its
    ''' result has the same format as GetLastGPSPositions(1).
    ''' </summary>
    Public Function GetLastSingleGPSPosition() As String Implements _NaNoProtocol.GetLastSingleGPSPosition
        If CommType = "TCPIP" Then
            GetLastSingleGPSPosition = privGetLastGPSPositions(1, TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            GetLastSingleGPSPosition = privGetLastGPSPositions(1, "", "")
        End If
    End Function

    Public Function GetNaNoType() As String Implements _NaNoProtocol.GetNaNoType
        If CommType = "TCPIP" Then
            GetNaNoType = privGetNaNoType(TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            GetNaNoType = privGetNaNoType("", "")
        End If
    End Function

    ''' <summary>
    ''' A valid position runs from 1 to TAGSIZE - 1 and reads one entry through
    ''' privGetWTPhoneBookForTCP on either link. For example, with the default position 0 a TCPIP
    ''' caller gets "ERROR", while a serial caller gets the whole phone book from
    ''' privGetWTPhoneBook.
    ''' </summary>
    Public Function GetNaNoPhoneBook(Optional ByVal position As Integer = 0) As String Implements _NaNoProtocol.GetNaNoPhoneBook
        If CommType = "TCPIP" Then
            ' Uses non-short-circuit And, so both bounds are evaluated; the result is the same
            ' since neither side has side effects.
            If position > 0 And position < TAGSIZE Then
                GetNaNoPhoneBook = privGetWTPhoneBookForTCP(position, TCPIPDestSerialNo, TCPIPMySerialNo)
            Else
                GetNaNoPhoneBook = "ERROR"
            End If
        Else
            If position > 0 And position < TAGSIZE Then
                GetNaNoPhoneBook = privGetWTPhoneBookForTCP(position, "", "")
            Else
                GetNaNoPhoneBook = privGetWTPhoneBook("", "")
            End If
        End If

    End Function

    ''' <summary>
    ''' Writing the whole array is refused on TCPIP, where False comes back without contacting the
    ''' device. Over TCPIP, entries are written one at a time through SetWTPhoneBookTCP or
    ''' SetNaNoPhoneBookItem.
    ''' </summary>
    Public Function SetNaNoPhoneBook(ByVal matrPhoneBook() As String) As Boolean Implements _NaNoProtocol.SetNaNoPhoneBook
        If CommType = "TCPIP" Then
            SetNaNoPhoneBook = False
        Else
            SetNaNoPhoneBook = privSetWTPhoneBook(matrPhoneBook, "", "")
        End If

    End Function
    ''' <summary>
    ''' The mirror of SetNaNoPhoneBook: it writes only over TCPIP and returns False on any other
    ''' link.
    ''' </summary>
    Public Function SetWTPhoneBookTCP(ByVal phoneNumber As String, ByVal position As Integer) As Boolean Implements _NaNoProtocol.SetWTPhoneBookTCP

        If CommType = "TCPIP" Then
            SetWTPhoneBookTCP = privSetWTPhoneBookTCP(phoneNumber, position, TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            SetWTPhoneBookTCP = False
        End If

    End Function

    ''' <summary>
    ''' Unlike SetWTPhoneBookTCP, this works on both links and calls privSetWTPhoneBookItem.
    ''' </summary>
    Public Function SetNaNoPhoneBookItem(ByVal phoneNumber As String, ByVal position As Integer) As Boolean Implements _NaNoProtocol.SetNaNoPhoneBookItem
        If CommType = "TCPIP" Then
            SetNaNoPhoneBookItem = privSetWTPhoneBookItem(phoneNumber, position, TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            SetNaNoPhoneBookItem = privSetWTPhoneBookItem(phoneNumber, position, "", "")
        End If
    End Function

    Public Function GetNaNoSIMNumber() As String Implements _NaNoProtocol.GetNaNoSIMNumber
        If CommType = "TCPIP" Then
            GetNaNoSIMNumber = privGetWTSIMNumber(TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            GetNaNoSIMNumber = privGetWTSIMNumber("", "")
        End If

    End Function

    Public Function SetNaNoSIMNumber(ByVal strSIMNumber As String) As Boolean Implements _NaNoProtocol.SetNaNoSIMNumber
        If CommType = "TCPIP" Then
            SetNaNoSIMNumber = privSetWTSIMNumber(strSIMNumber, TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            SetNaNoSIMNumber = privSetWTSIMNumber(strSIMNumber, "", "")
        End If
    End Function
    Public Function GetSIMPhoneBook() As String Implements _NaNoProtocol.GetSIMPhoneBook
        If CommType = "TCPIP" Then
            GetSIMPhoneBook = privGetSIMPhoneBook(TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            GetSIMPhoneBook = privGetSIMPhoneBook("", "")
        End If
    End Function
    Public Function AddSIMPhoneBookItem(ByVal strSIMNumber As String, ByVal strItemDescription As String, Optional ByVal intFastButton As Integer = 0) As Boolean Implements _NaNoProtocol.AddSIMPhoneBookItem
        If CommType = "TCPIP" Then
            AddSIMPhoneBookItem = privAddSIMPhoneBookItem(strSIMNumber, strItemDescription, intFastButton, TCPIPDestSerialNo, TCPIPMySerialNo)
        Else

            AddSIMPhoneBookItem = privAddSIMPhoneBookItem(strSIMNumber, strItemDescription, intFastButton, "", "")
        End If
    End Function
    ''' <summary>
    ''' strPos is passed as text, unlike the integer positions of the device phone book methods; the
    ''' worker receives it unchanged.
    ''' </summary>
    Public Function EditSIMPhoneBookItem(ByVal strPos As String, ByVal strSIMNumber As String, ByVal strItemDescription As String, Optional ByVal intFastButton As Integer = 0) As Boolean Implements _NaNoProtocol.EditSIMPhoneBookItem
        If CommType = "TCPIP" Then
            EditSIMPhoneBookItem = privEditSIMPhoneBookItem(strPos, strSIMNumber, strItemDescription, intFastButton, TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            EditSIMPhoneBookItem = privEditSIMPhoneBookItem(strPos, strSIMNumber, strItemDescription, intFastButton, "", "")
        End If
    End Function
    Public Function DeleteSIMPhoneBookItem(ByVal strPos As String) As Boolean Implements _NaNoProtocol.DeleteSIMPhoneBookItem
        If CommType = "TCPIP" Then
            DeleteSIMPhoneBookItem = privDeleteSIMPhoneBookItem(strPos, TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            DeleteSIMPhoneBookItem = privDeleteSIMPhoneBookItem(strPos, "", "")
        End If
    End Function

    Public Function GetRingsBeforeNextNo() As String Implements _NaNoProtocol.GetRingsBeforeNextNo
        If CommType = "TCPIP" Then
            GetRingsBeforeNextNo = privGetRingsBeforeNextNo(TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            GetRingsBeforeNextNo = privGetRingsBeforeNextNo("", "")
        End If

    End Function

    Public Function GetAlertsRetriesNo() As String Implements _NaNoProtocol.GetAlertsRetriesNo
        If CommType = "TCPIP" Then
            GetAlertsRetriesNo = privGetAlertsRetriesNo(TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            GetAlertsRetriesNo = privGetAlertsRetriesNo("", "")
        End If

    End Function

    Public Function SetRingsBeforeNextNo(ByVal intRings As Integer) As Boolean Implements _NaNoProtocol.SetRingsBeforeNextNo
        If CommType = "TCPIP" Then
            SetRingsBeforeNextNo = privSetRingsBeforeNextNo(intRings, TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            SetRingsBeforeNextNo = privSetRingsBeforeNextNo(intRings, "", "")
        End If

    End Function
    Public Function SetAlertsRetriesNo(ByVal intRetries As Integer) As Boolean Implements _NaNoProtocol.SetAlertsRetriesNo
        If CommType = "TCPIP" Then
            SetAlertsRetriesNo = privSetAlertsRetriesNo(intRetries, TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            SetAlertsRetriesNo = privSetAlertsRetriesNo(intRetries, "", "")
        End If

    End Function

    Public Function GetSMSAlertsSettings() As String Implements _NaNoProtocol.GetSMSAlertsSettings
        If CommType = "TCPIP" Then
            GetSMSAlertsSettings = privGetSMSAlertsSettings(TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            GetSMSAlertsSettings = privGetSMSAlertsSettings("", "")
        End If
    End Function
    Public Function SetSMSAlertsSettings(ByVal boolserverMode As Boolean, ByVal boolWithGoogleLink As Boolean, ByVal boolWithLastPoints As Boolean) As Boolean Implements _NaNoProtocol.SetSMSAlertsSettings
        If CommType = "TCPIP" Then
            SetSMSAlertsSettings = privSetSMSAlertsSettings(boolserverMode, boolWithGoogleLink, boolWithLastPoints, TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            SetSMSAlertsSettings = privSetSMSAlertsSettings(boolserverMode, boolWithGoogleLink, boolWithLastPoints, "", "")
        End If
    End Function
    Public Function GetSMSAlertsText() As String Implements _NaNoProtocol.GetSMSAlertsText
        ' These locals default to empty, so the single call below serves both links. This does the
        ' same job as the If/Else form used elsewhere.
        Dim strDestSerialNo As String = ""
        Dim strMySerialNo As String = ""
        If CommType = "TCPIP" Then
            strDestSerialNo = TCPIPDestSerialNo
            strMySerialNo = TCPIPMySerialNo
        End If

        Dim strRet As String = privGetSMSAlertsText(strDestSerialNo, strMySerialNo)
        GetSMSAlertsText = strRet

    End Function
    ''' <summary>
    ''' Only the battery text is settable from here. The first three text arguments of
    ''' privSetSMSAlertsText are always sent as empty strings.
    ''' </summary>
    Public Function SetSMSAlertsText(ByVal strBattery As String) As Boolean Implements _NaNoProtocol.SetSMSAlertsText
        Dim strDestSerialNo As String = ""
        Dim strMySerialNo As String = ""
        If CommType = "TCPIP" Then
            strDestSerialNo = TCPIPDestSerialNo
            strMySerialNo = TCPIPMySerialNo
        End If
        SetSMSAlertsText = privSetSMSAlertsText("", "", "", strBattery, strDestSerialNo, strMySerialNo)

    End Function

    Public Function GetGPRSSettings() As String Implements _NaNoProtocol.GetGPRSSettings
        Dim strDestSerialNo As String = ""
        Dim strMySerialNo As String = ""
        If CommType = "TCPIP" Then
            strDestSerialNo = TCPIPDestSerialNo
            strMySerialNo = TCPIPMySerialNo
        End If

        Dim strRet As String = privGetGPRSSettings(strDestSerialNo, strMySerialNo)
        GetGPRSSettings = strRet

    End Function

    ''' <summary>
    ''' The optional boolSMS is placed last in the worker's argument list, after the two serial
    ''' numbers, unlike the other parameters, which keep their order.
    ''' </summary>
    Public Function SetGPRSSettings(ByVal GPRSMode As String, ByVal boolScheduleByReadingsON As Boolean, ByVal strReadingsNo As String, ByVal boolScheduleByTimeON As Boolean, ByVal strTimeMode As String, ByVal strTimeValue As String, ByVal strStartTime As String, Optional ByVal boolSMS As Boolean = False) As Boolean Implements _NaNoProtocol.SetGPRSSettings
        Dim strDestSerialNo As String = ""
        Dim strMySerialNo As String = ""
        If CommType = "TCPIP" Then
            strDestSerialNo = TCPIPDestSerialNo
            strMySerialNo = TCPIPMySerialNo
        End If

        SetGPRSSettings = privSetGPRSSettings(GPRSMode, boolScheduleByReadingsON, strReadingsNo, boolScheduleByTimeON, strTimeMode, strTimeValue, strStartTime, strDestSerialNo, strMySerialNo, boolSMS)


    End Function
    ''' <summary>
    ''' Returns an Integer ID, while GetBatteryAlertSMSPhoneNoID returns its IDs as a String; the
    ''' format comes from each worker.
    ''' </summary>
    Public Function GetGPRSFailurePhoneNoID() As Integer Implements _NaNoProtocol.GetGPRSFailurePhoneNoID
        If CommType = "TCPIP" Then
            GetGPRSFailurePhoneNoID = privGetGPRSFailurePhoneNoID(TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            GetGPRSFailurePhoneNoID = privGetGPRSFailurePhoneNoID("", "")
        End If

    End Function
    Public Function SetGPRSFailurePhoneNoID(ByVal intPhoneNoID As Integer) As Boolean Implements _NaNoProtocol.SetGPRSFailurePhoneNoID
        If CommType = "TCPIP" Then
            SetGPRSFailurePhoneNoID = privSetGPRSFailurePhoneNoID(intPhoneNoID, TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            SetGPRSFailurePhoneNoID = privSetGPRSFailurePhoneNoID(intPhoneNoID, "", "")
        End If
    End Function

    Public Function GetGPRSReservedTag() As String Implements _NaNoProtocol.GetGPRSReservedTag
        If CommType = "TCPIP" Then
            GetGPRSReservedTag = privGetGPRSReservedTag(TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            GetGPRSReservedTag = privGetGPRSReservedTag("", "")
        End If

    End Function
    Public Function SetGPRSReservedTag(ByVal strReservedTag As String) As Boolean Implements _NaNoProtocol.SetGPRSReservedTag
        If CommType = "TCPIP" Then
            SetGPRSReservedTag = privSetGPRSReservedTag(strReservedTag, TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            SetGPRSReservedTag = privSetGPRSReservedTag(strReservedTag, "", "")
        End If
    End Function

    Public Function GetGPRS_P2PModeParameters() As String Implements _NaNoProtocol.GetGPRS_P2PModeParameters
        Dim strDestSerialNo As String = ""
        Dim strMySerialNo As String = ""
        If CommType = "TCPIP" Then
            strDestSerialNo = TCPIPDestSerialNo
            strMySerialNo = TCPIPMySerialNo
        End If

        Dim strRet As String = privGetGPRS_P2PModeParameters(strDestSerialNo, strMySerialNo)
        GetGPRS_P2PModeParameters = strRet

    End Function
    Public Function GetGPRS_FTPModeParameters() As String Implements _NaNoProtocol.GetGPRS_FTPModeParameters
        If CommType = "TCPIP" Then
            GetGPRS_FTPModeParameters = privGetGPRS_FTPModeParameters(TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            GetGPRS_FTPModeParameters = privGetGPRS_FTPModeParameters("", "")
        End If

    End Function
    ''' <summary>
    ''' The backup server address and port default to empty, and boolForSMS is passed after the
    ''' serial numbers, as in SetGPRSSettings.
    ''' </summary>
    Public Function SetGPRS_P2PModeParameters(ByVal strAPNName As String, ByVal strAPNUser As String, ByVal strAPNPwd As String,
                                                ByVal strServerP2PIPAddress As String, ByVal strServerP2PPort As String,
                                                Optional ByVal strServerP2PIPAddressBackup As String = "", Optional ByVal strServerP2PPortBackup As String = "", Optional ByVal boolForSMS As Boolean = False) As Boolean Implements _NaNoProtocol.SetGPRS_P2PModeParameters
        Dim strDestSerialNo As String = ""
        Dim strMySerialNo As String = ""
        If CommType = "TCPIP" Then
            strDestSerialNo = TCPIPDestSerialNo
            strMySerialNo = TCPIPMySerialNo
        End If

        SetGPRS_P2PModeParameters = privSetGPRS_P2PModeParameters(strAPNName, strAPNUser, strAPNPwd,
                                                strServerP2PIPAddress, strServerP2PPort,
                                                strServerP2PIPAddressBackup, strServerP2PPortBackup, strDestSerialNo, strMySerialNo, boolForSMS)

    End Function

    Public Function SetGPRS_FTPModeParameters(strAPNName As String, strAPNUser As String, strAPNPwd As String,
                                             strServerFTPIPAddress As String, strServerFTPPort As String, strFTPUser As String, strFTPPwd As String) As Boolean Implements _NaNoProtocol.SetGPRS_FTPModeParameters
        If CommType = "TCPIP" Then
            SetGPRS_FTPModeParameters = privSetGPRS_FTPModeParameters(strAPNName, strAPNUser, strAPNPwd,
                                                strServerFTPIPAddress, strServerFTPPort, strFTPUser, strFTPPwd, TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            SetGPRS_FTPModeParameters = privSetGPRS_FTPModeParameters(strAPNName, strAPNUser, strAPNPwd,
                                             strServerFTPIPAddress, strServerFTPPort, strFTPUser, strFTPPwd, "", "")
        End If
    End Function



    Public Function GetBatteryAlertSettings() As String Implements _NaNoProtocol.GetBatteryAlertSettings
        If CommType = "TCPIP" Then
            GetBatteryAlertSettings = privGetBatteryAlertSettings(TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            GetBatteryAlertSettings = privGetBatteryAlertSettings("", "")
        End If

    End Function
    Public Function SetBatteryAlertSettings(ByVal boolSMSLowBatteryAlertON As Boolean, ByVal boolGPRSLowBatteryAlertON As Boolean) As Boolean Implements _NaNoProtocol.SetBatteryAlertSettings
        If CommType = "TCPIP" Then
            SetBatteryAlertSettings = privSetBatteryAlertSettings(boolSMSLowBatteryAlertON, boolGPRSLowBatteryAlertON, TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            SetBatteryAlertSettings = privSetBatteryAlertSettings(boolSMSLowBatteryAlertON, boolGPRSLowBatteryAlertON, "", "")
        End If

    End Function

    Public Function GetBatteryAlertSMSPhoneNoID() As String Implements _NaNoProtocol.GetBatteryAlertSMSPhoneNoID
        If CommType = "TCPIP" Then
            GetBatteryAlertSMSPhoneNoID = privGetBatteryAlertSMSPhoneNoID(TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            GetBatteryAlertSMSPhoneNoID = privGetBatteryAlertSMSPhoneNoID("", "")
        End If

    End Function
    ''' <summary>
    ''' Exactly four phone-number IDs are taken and passed in order to
    ''' privSetBatteryAlertSMSPhoneNoID. The worker decides what an unused slot means.
    ''' </summary>
    Public Function SetBatteryAlertSMSPhoneNoID(ByVal intPhoneNoID_1 As Integer, ByVal intPhoneNoID_2 As Integer, ByVal intPhoneNoID_3 As Integer, ByVal intPhoneNoID_4 As Integer) As Boolean Implements _NaNoProtocol.SetBatteryAlertSMSPhoneNoID
        If CommType = "TCPIP" Then
            SetBatteryAlertSMSPhoneNoID = privSetBatteryAlertSMSPhoneNoID(intPhoneNoID_1, intPhoneNoID_2, intPhoneNoID_3, intPhoneNoID_4, TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            SetBatteryAlertSMSPhoneNoID = privSetBatteryAlertSMSPhoneNoID(intPhoneNoID_1, intPhoneNoID_2, intPhoneNoID_3, intPhoneNoID_4, "", "")
        End If
    End Function

    Public Function GetAcousticSignalsProfile() As String Implements _NaNoProtocol.GetAcousticSignalsProfile
        If CommType = "TCPIP" Then
            GetAcousticSignalsProfile = privGetAcousticSignalsProfile(TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            GetAcousticSignalsProfile = privGetAcousticSignalsProfile("", "")
        End If

    End Function
    Public Function SetAcousticSignalsProfile(ByVal strValue As String) As Boolean Implements _NaNoProtocol.SetAcousticSignalsProfile
        If CommType = "TCPIP" Then
            SetAcousticSignalsProfile = privSetAcousticSignalsProfile(strValue, TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            SetAcousticSignalsProfile = privSetAcousticSignalsProfile(strValue, "", "")
        End If
    End Function
    ''' <summary>
    ''' Only TCPIP is supported here. Any other link gets the literal "N/A" instead of a device
    ''' reply, so callers must treat that value as "not sent".
    ''' </summary>
    Public Function SetDisplayMessage(ByVal strMessage As String) As String Implements _NaNoProtocol.SetDisplayMessage
        If CommType = "TCPIP" Then
            SetDisplayMessage = privSetDisplayMessage(strMessage, TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            Return "N/A"
        End If
    End Function

    Public Function GetTagList() As String Implements _NaNoProtocol.GetTagList
        If CommType = "TCPIP" Then
            GetTagList = privGetTagList(TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            GetTagList = privGetTagList("", "")
        End If
    End Function
    Public Function SetTagList(strTagList As String) As Boolean Implements _NaNoProtocol.SetTagList
        If CommType = "TCPIP" Then
            SetTagList = privSetTagList(strTagList, TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            SetTagList = privSetTagList(strTagList, "", "")
        End If
    End Function
    ''' <summary>
    ''' Clears the list through its own worker rather than calling privSetTagList with an empty
    ''' list.
    ''' </summary>
    Public Function ClearTagList() As Boolean Implements _NaNoProtocol.ClearTagList
        If CommType = "TCPIP" Then
            ClearTagList = privClearTagList(TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            ClearTagList = privClearTagList("", "")
        End If
    End Function
    ''' <summary>
    ''' Calls privReadWTConfig, so the device configuration is read and written into the named local
    ''' file.
    ''' </summary>
    Public Function MakeConfigFile(ByVal strConfigDestinationFileNameWithPath As String) As Boolean Implements _NaNoProtocol.MakeConfigFile
        If CommType = "TCPIP" Then
            MakeConfigFile = privReadWTConfig(strConfigDestinationFileNameWithPath, TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            MakeConfigFile = privReadWTConfig(strConfigDestinationFileNameWithPath, "", "")
        End If
    End Function

    ''' <summary>
    ''' The reverse of MakeConfigFile: privWriteWTConfig takes the local file as its source for the
    ''' device.
    ''' </summary>
    Public Function LoadConfigFile(ByVal strConfigSourceFileNameWithPath As String) As Boolean Implements _NaNoProtocol.LoadConfigFile
        If CommType = "TCPIP" Then
            LoadConfigFile = privWriteWTConfig(strConfigSourceFileNameWithPath, TCPIPDestSerialNo, TCPIPMySerialNo)
        Else
            LoadConfigFile = privWriteWTConfig(strConfigSourceFileNameWithPath, "", "")
        End If

    End Function

#Region "msComm Serial COM"
    ''' <summary>
    ''' The getter has side effects. It first stores the flag as the return value, then opens or
    ''' closes LocalSerialPort to match it. Exceptions are swallowed, so the flag is still returned
    ''' if the port fails to open.
    ''' </summary>
    Public Property UseSerialCOMStreaming() As Boolean Implements _NaNoProtocol.UseSerialCOMStreaming
        Get
            UseSerialCOMStreaming = _boolUseCOMStreaming
            Try
                If _boolUseCOMStreaming Then

                    ' An already open port is left untouched. A non-empty LocalCOMUsed also blocks
                    ' opening here, so the port is opened only when that name is empty.
                    If LocalSerialPort.IsOpen Then
                    ElseIf LocalCOMUsed = "" Then

                        ' Fixed line settings: 115200 baud, 8 data bits, no parity, one stop bit,
                        ' no handshake, with DTR and RTS held low. The ANSI default encoding is
                        ' used for text.
                        With LocalSerialPort
                            .PortName = LocalSerialCOMPort
                            .BaudRate = 115200
                            .Handshake = Handshake.None
                            .DtrEnable = False
                            .RtsEnable = False
                            .Parity = Parity.None
                            .DataBits = 8
                            .StopBits = StopBits.One
                            .Encoding = System.Text.Encoding.Default
                        End With

                        LocalSerialPort.Open()
                    End If

                Else
                    ' When streaming is off, the port is closed only if LocalCOMUsed is empty;
                    ' otherwise it is left open.
                    If LocalCOMUsed = "" Then
                        If LocalSerialPort.IsOpen Then
                            LocalSerialPort.Close()
                        End If
                    End If
                End If

            Catch ex As Exception

            End Try
        End Get
        Set(ByVal value As Boolean)

            ' This tests the flag as it was before the assignment below, so the close branch runs
            ' only when streaming was already off. Opening never happens in the setter; it waits
            ' for the next read of the getter.
            If _boolUseCOMStreaming Then
            Else
                If LocalCOMUsed = "" Then
                    If LocalSerialPort.IsOpen Then
                        LocalSerialPort.Close()
                    End If
                End If
            End If

            _boolUseCOMStreaming = value
        End Set
    End Property

    Public ReadOnly Property SerialCOMStreaming() As clsSerialCOMStreaming Implements _NaNoProtocol.SerialCOMStreaming
        Get
            SerialCOMStreaming = _lstCOMStreaming
        End Get

    End Property

    ''' <summary>
    ''' Empties the shared _lstCOMStreaming collection, which SerialCOMStreaming and
    ''' SerialCOMStreamingTxt both read.
    ''' </summary>
    Public Sub ClearSerialCOMStreaming() Implements _NaNoProtocol.ClearSerialCOMStreaming
        _lstCOMStreaming.clearAll()
    End Sub

    Public Function SendCOMStreaming(ByVal strCommand As String) As Boolean Implements _NaNoProtocol.SendCOMStreaming
        SendCOMStreaming = privSendCOMStreaming(strCommand)
    End Function

    ''' <summary>
    ''' Flattens every collected entry into one string. Each entry becomes Valore, Splitter1,
    ''' ValoreHex, Splitter1, numeric Verso, then Splitter2. For example, Valore "A", ValoreHex "41"
    ''' and Verso 1 with ";" and "|" give "A;41;1|". With the default empty splitters the fields run
    ''' together.
    ''' </summary>
    Public ReadOnly Property SerialCOMStreamingTxt(Optional ByVal Splitter1 As String = "", _
    Optional ByVal Splitter2 As String = "") As String
        Get
            Dim i As Integer
            Dim strSplitter1 As String = ""
            Dim strSplitter2 As String = ""

            Dim stringa As String = ""
            ' An empty splitter simply leaves the local as "", so these checks give the same
            ' result as assigning the arguments directly.
            If Splitter1 <> "" Then
                strSplitter1 = Splitter1
            End If
            If Splitter2 <> "" Then
                strSplitter2 = Splitter2
            End If

            stringa = ""
            ' Uses repeated string concatenation, so the cost grows with the square of the entry
            ' count on large captures.
            For i = 0 To _lstCOMStreaming.Count - 1
                stringa = stringa & _lstCOMStreaming(i).Valore & strSplitter1 & _lstCOMStreaming(i).ValoreHex & _
                strSplitter1 & CInt(_lstCOMStreaming(i).Verso) & strSplitter2
            Next i
            SerialCOMStreamingTxt = stringa
        End Get
    End Property
#End Region

#Region "multilang"
    ''' <summary>
    ''' Reads one INI value into a space-filled buffer of MaxLenTrString characters and returns the
    ''' first nCount characters. A value longer than the buffer comes back truncated by the API.
    ''' </summary>
    Private Function IniRead(ByVal [Section] As String, ByVal [Key] As String, _
                             Optional ByVal lpDefault As String = "", Optional ByVal bRaiseError As Boolean = False, Optional ByVal Filename As String = "") As String
        Dim sBuffer As String
        Dim nCount As Integer


        ' The Win32 call writes into this preallocated buffer and returns how many characters it
        ' copied.
        sBuffer = New String(Chr(32), MaxLenTrString)

        ' With no file given, the English language file in the application folder is used.
        If Filename = "" Then
            Filename = Application.StartupPath & "\lang_EN.INI"
        End If

        ' GetPrivateProfileString API reads the INI file
        nCount = GetPrivateProfileString([Section], [Key], lpDefault, sBuffer, sBuffer.Length, Filename)
        ' if nCount=0 the key wasn't found
        If nCount = 0 Then
            ' A zero count also occurs when the key exists but is empty and lpDefault is empty, so
            ' the error cannot tell a missing key from an empty value. If lpDefault is non-empty,
            ' the API copies it and no error is raised.
            If bRaiseError Then
                Dim st As String
                If Not (File.Exists(Filename)) Then
                    ' TrString calls IniRead with bRaiseError False, so building this message
                    ' cannot raise the same error again.
                    st = TrString("@96@") & " " & Filename
                Else
                    st = TrString("@599@")
                End If
                Throw New Exception(st)

            End If
        End If
        ' return just the string read
        Return sBuffer.Substring(0, nCount)
    End Function

    ''' <summary>
    ''' WritePrivateProfileString returns nonzero on success. A zero result raises an error only
    ''' when bRaiseError is set; otherwise it only turns the result False.
    ''' </summary>
    Private Function IniWrite(ByVal [Section] As String, ByVal [Key] As String, ByVal Value As String, Optional ByVal bRaiseError As Boolean = False, Optional ByVal Filename As String = "") As Boolean
        If Filename = "" Then
            Filename = Application.StartupPath & "\lang_EN.INI"
        End If
        Dim nCount As Integer = WritePrivateProfileString([Section], [Key], Value, Filename)

        If nCount = 0 And bRaiseError Then
            Dim st As String
            If Not (File.Exists(Filename)) Then
                st = TrString("@96@") & " " & Filename
            Else
                st = TrString("@97@")
            End If
            Throw New Exception(st)
        End If

        ' IIf returns Object, which is converted back to Boolean on return.
        Return IIf(nCount = 0, False, True)
    End Function

    Private Function TrString(ByVal str As String) As String
        ' Each call also refreshes MaxTranslID from the MaxIDUsed key of the same file.
        Dim strApp As String = IniRead("TRANSLATIONS", "MaxIDUsed", "", False, Application.StartupPath & "\lang_" & LanguageSW & ".INI")

        ' If MaxIDUsed is absent or empty, it is written back as 0, which creates the key and the
        ' file entry on first use.
        If strApp = "" Then
            MaxTranslID = 0
            IniWrite("TRANSLATIONS", "MaxIDUsed", MaxTranslID, False, Application.StartupPath & "\lang_" & LanguageSW & ".INI")
        Else
            ' CInt throws if MaxIDUsed holds non-numeric text, so a corrupted language file makes
            ' every translation fail.
            MaxTranslID = CInt(strApp)
        End If

        str = Replace(str, "@", "")
        If Not (IsNumeric(str)) Then
            If (Mid(str, 1, 13) = "Pellara Suite -") Then
                TrString = str
            ElseIf (str Is Nothing) OrElse (str = ">>") Then
                TrString = str
            Else
                ' Pumps pending window messages before returning, so UI event handlers can run in
                ' the middle of the caller's work.
                Application.DoEvents()
                TrString = str
            End If

        Else
            Dim strVal As String
            strVal = IniRead("TRANSLATIONS", "@" & str & "@", "", False, Application.StartupPath & "\lang_" & LanguageSW & ".INI")
            TrString = strVal

        End If
    End Function
#End Region

#Region "Chiavi"
    ''' <summary>
    ''' Hashes the UTF-16 little-endian bytes of the text with MD5 and returns the 16-byte digest as
    ''' 24 Base64 characters ending in "==".
    ''' </summary>
    Private Function GenerateHash(ByVal SourceText As String) As String

        'Create a UnicodeEncoder to convert between byte array and string.
        Dim Ue As New UnicodeEncoding

        'Create a byte array to hold the original data.
        Dim ByteSourceText() As Byte = Ue.GetBytes(SourceText)
        'Create a new MD5CryptoServiceProvider object to generate hashes.
        Dim Md5 As New MD5CryptoServiceProvider
        ' The same text gives a different digest here than in getMD5Hash, because the two helpers
        ' encode the input bytes differently.
        Dim ByteHash() As Byte = Md5.ComputeHash(ByteSourceText)

        'Return a base64 encoded string to the 'Return Value'
        Return Convert.ToBase64String(ByteHash)


    End Function

    ''' <summary>
    ''' Hashes the ASCII bytes of the text with MD5. Characters outside ASCII become "?" before
    ''' hashing, so different non-ASCII strings can collide.
    ''' </summary>
    Private Function getMD5Hash(ByVal strToHash As String) As String
        'the hash is returned as hexadecimal text so that it can be stored


        Dim md5Obj As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim bytesToHash() As Byte = System.Text.Encoding.ASCII.GetBytes(strToHash)

        bytesToHash = md5Obj.ComputeHash(bytesToHash)

        Dim strResult As String = ""
        Dim b As Byte
        ' Each byte becomes two lowercase hex digits, giving a 32-character result; for example,
        ' byte 10 becomes "0a".
        For Each b In bytesToHash
            strResult += b.ToString("x2")
        Next
        Return strResult

    End Function
#End Region

End Class
