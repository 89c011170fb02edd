' Exposes the device API of the NaNoProtocol class through the _NaNoProtocol interface. Most
' public methods only route the call: when CommType is "TCPIP" they pass the destination serial
' number (TCPIPDestSerialNo) and the configurator's own serial number (TCPIPMySerialNo) to a
' private counterpart, and otherwise they pass empty strings. Remote commands can also be queued
' in matrCmdSMS, with index 0 kept as an empty placeholder, and SendSMSCommands then sends them in
' batches. Set TCPIPDestSerialNo before queuing commands, because setting it clears the queue.
Imports System
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports LowLevel.FunctionsLC

Imports LowLevel

<ClassInterface(ClassInterfaceType.None)> _
Partial Public Class NaNoProtocol
    Implements _NaNoProtocol

#Region "Costanti per EEPROM"

#End Region

    ' ------------------------------------------------------------------------
#Region "Campi e Proprietà"
    ' ------------------------------------------------------------------------

    Private matrCmdSMS() As String

    ''' <summary>
    ''' Under TCPIP the getter first copies the destination serial number into privDeviceSN, so the
    ''' cached value changes as a side effect of reading the property; on other links it returns
    ''' privDeviceSN unchanged.
    ''' </summary>
    Public ReadOnly Property DeviceSN() As String Implements _NaNoProtocol.DeviceSN
        Get

            If CommType = "TCPIP" Then
                privDeviceSN = TCPIPDestSerialNo
            End If

            DeviceSN = privDeviceSN

        End Get
    End Property

    Public ReadOnly Property DeviceFw() As String Implements _NaNoProtocol.DeviceFw
        Get
            DeviceFw = privDeviceFw
        End Get
    End Property

    Public ReadOnly Property DeviceType() As String Implements _NaNoProtocol.DeviceType
        Get
            DeviceType = privDeviceType
        End Get
    End Property

    ''' <summary>
    ''' SendSMSCommands reads boolShowError to decide whether a caught exception is shown in a
    ''' message box or dropped.
    ''' </summary>
    Public Property ShowErrors() As Boolean Implements _NaNoProtocol.ShowErrors
        Get
            ShowErrors = boolShowError
        End Get
        Set(ByVal value As Boolean)
            boolShowError = value
        End Set
    End Property

#End Region

#Region "LocalSerialCOM"
    Public Property LocalSerialCOMPort() As String Implements _NaNoProtocol.LocalSerialCOMPort
        Get
            LocalSerialCOMPort = strLocalSerialCOMPort
        End Get
        Set(ByVal value As String)
            strLocalSerialCOMPort = value
        End Set
    End Property
#End Region

#Region "RxTimeOut"
    Public Property RxTimeOut() As Integer Implements _NaNoProtocol.RxTimeOut
        Get
            RxTimeOut = privRxTimeOut
        End Get
        Set(ByVal value As Integer)
            privRxTimeOut = value
        End Set
    End Property
#End Region

#Region "TCPIP Network RxTimeOut"
    Public Property TCPIPNetworkRxTimeOut() As Integer Implements _NaNoProtocol.TCPIPNetworkRxTimeOut
        Get
            TCPIPNetworkRxTimeOut = privTCPIPNetworkRxTimeOut
        End Get
        Set(ByVal value As Integer)
            privTCPIPNetworkRxTimeOut = value
        End Set
    End Property
#End Region


#Region "TCPIP Serial No"

    Public Property TCPIPNetworkHost() As String Implements _NaNoProtocol.TCPIPNetworkHost
        Get
            TCPIPNetworkHost = NetworkRemoteHost
        End Get
        Set(ByVal value As String)
            NetworkRemoteHost = value
        End Set
    End Property

    Public Property TCPIPNetworkPort() As Integer Implements _NaNoProtocol.TCPIPNetworkPort
        Get
            TCPIPNetworkPort = NetworkRemotePort
        End Get
        Set(ByVal value As Integer)
            NetworkRemotePort = value
        End Set
    End Property

    Public Property TCPIPMySerialNo() As String Implements _NaNoProtocol.TCPIPMySerialNo
        Get
            TCPIPMySerialNo = ConfiguratorSerialNo
        End Get
        Set(ByVal value As String)
            ConfiguratorSerialNo = value
        End Set
    End Property

    ''' <summary>
    ''' The getter and setter use DestinationSerialNo, which DeviceSN and every TCPIP branch below
    ''' read through this property.
    ''' </summary>
    Public Property TCPIPDestSerialNo() As String Implements _NaNoProtocol.TCPIPDestSerialNo
        Get
            TCPIPDestSerialNo = DestinationSerialNo
        End Get
        Set(ByVal value As String)
            ' Calling SMSInitialize before the new value is stored empties the SMS command queue
            ' on every assignment, even when the value does not change. Commands queued for one
            ' device are therefore never sent to the next one.
            SMSInitialize()
            DestinationSerialNo = value
        End Set
    End Property

    ''' <summary>
    ''' The local flag is fixed at False, so the call always goes to privNetworkConnectOLD with the
    ''' configurator's own serial number, and the result is whatever that call returns.
    ''' </summary>
    Public Function NetworkConnect() As Boolean Implements _NaNoProtocol.NetworkConnect
        Dim boolNewProtocol As Boolean = False
        If boolNewProtocol Then
            ' This branch is the only place that starts the background riceviSempre thread before
            ' it connects.
            Dim thrRicevi As New Thread(AddressOf riceviSempre)
            thrRicevi.Start()
            NetworkConnect = privNetworkConnect()
        Else
            NetworkConnect = privNetworkConnectOLD(TCPIPMySerialNo)
        End If
    End Function

    ''' <summary>
    ''' Uses the same fixed-flag choice as NetworkConnect, so it pairs with
    ''' privNetworkDisconnectOLD.
    ''' </summary>
    Public Function NetworkDisconnect() As Boolean Implements _NaNoProtocol.NetworkDisconnect
        Dim boolNewProtocol As Boolean = False
        If boolNewProtocol Then
            NetworkDisconnect = privNetworkDisconnect()
        Else
            NetworkDisconnect = privNetworkDisconnectOLD()
        End If
    End Function

    ''' <summary>
    ''' Uses the same selection, so the connection state comes from privIsTCPIPConnectedOLD.
    ''' </summary>
    Public Function IsTCPIPConnected() As Boolean Implements _NaNoProtocol.IsTCPIPConnected
        Dim boolNewProtocol As Boolean = False
        If boolNewProtocol Then
            IsTCPIPConnected = privIsTCPIPConnected()
        Else
            IsTCPIPConnected = privIsTCPIPConnectedOLD()
        End If
    End Function

    ''' <summary>
    ''' Returns listaDevice as it stands; this getter does nothing to refresh it.
    ''' </summary>
    Public ReadOnly Property TCPIPDeviceList() As String Implements _NaNoProtocol.TCPIPDeviceList
        Get
            Return listaDevice
        End Get
    End Property

    ''' <summary>
    ''' Outside TCPIP it returns False without contacting anything. Under TCPIP the private call's
    ''' result goes through CBool, so any nonzero or "True" result counts as success.
    ''' </summary>
    Public Function TCPIPUpdateDeviceList() As Boolean Implements _NaNoProtocol.TCPIPUpdateDeviceList
        If CommType = "TCPIP" Then
            Dim strDestSN As String = TCPIPDestSerialNo
            Dim strMySN As String = TCPIPMySerialNo
            TCPIPUpdateDeviceList = CBool(privTCPIPUpdateDeviceList(strDestSN, strMySN))
        Else
            TCPIPUpdateDeviceList = False
        End If
    End Function

    Public Property AutoKeepConnection() As Boolean Implements _NaNoProtocol.AutoKeepConnection
        Get
            AutoKeepConnection = privAutoKeepConnection
        End Get
        Set(ByVal value As Boolean)
            privAutoKeepConnection = value
        End Set
    End Property
#End Region

#Region "Proprietà: TxMessage & RxMessage"
    'Proprietà su cui sono scritti e letti i messaggi
    Dim TxMessage As String
    Dim RxMessage As String

#End Region

#Region "Proprietà: CommType - per tracciare la porta seriale usata"

    Dim TxMessageGPRSAlive As String
    Dim RxMessageGPRSAlive As String
    Dim TxMessageOUT As String
    Dim RxMessageOUT As String
    Dim matrStr() As String
    Dim matrRegistri() As String
    Dim matrGiustifiche() As String
    Dim matrBkUp() As String
    Dim DataReady As Boolean
    Dim matrPosGPS() As String


#Region " Disposable SerialPort "

    Dim TCPIPNetStr As NetworkStream

#End Region

#End Region

#Region "Proprietà: Gestione testo su eprom 1 - 2245 - Paragrafo 6.2"

    Dim strMemoriaNonCrittata() As String
    Dim matrCausali() As String
    Dim matrBackup() As String
    Dim matrBackupHex() As String
#End Region


#Region "Proprietà: GestioneIdentificativi"
    Const MATRICOLA As Integer = 7
    Const IDENTIFIER As Integer = 5
    Const ORADATA As Integer = 8
    Const GPSLAT As Integer = 8
    Const GPSLONG As Integer = 8
    Const GPSUTC As Integer = 8

    Dim NetworkRemotePort As Integer

#End Region

#Region "Costanti: interne"



    'eprom 1


    'Eprom 2

#End Region


#Region "Metodi Pubblici"

    ''' <summary>
    ''' SerialConnect, SerialDisconnect and KeepConnection return the private result unchanged and
    ''' do not check CommType.
    ''' </summary>
    Public Function SerialConnect() As Boolean Implements _NaNoProtocol.SerialConnect
        SerialConnect = privSerialConnect()
    End Function

    Public Function SerialDisconnect() As Boolean Implements _NaNoProtocol.SerialDisconnect
        SerialDisconnect = privSerialDisconnect()
    End Function

    Public Function KeepConnection() As Boolean Implements _NaNoProtocol.KeepConnection
        KeepConnection = privKeepConnection()
    End Function

    ''' <summary>
    ''' Shows the routing used by every getter and setter below. Under TCPIP, both serial numbers
    ''' are read once into locals and passed on. Otherwise the empty strings tell the private method
    ''' that no network addressing applies.
    ''' </summary>
    Public Function GetBatteryInfo() As String Implements _NaNoProtocol.GetBatteryInfo
        If CommType = "TCPIP" Then
            Dim strDestSN As String = TCPIPDestSerialNo
            Dim strMySN As String = TCPIPMySerialNo
            GetBatteryInfo = privGetBatteryInfo(strDestSN, strMySN)
        Else
            GetBatteryInfo = privGetBatteryInfo("", "")
        End If
    End Function

    ''' <summary>
    ''' ReDim to index 0 leaves a single empty element. Real commands start at index 1, so UBound
    ''' greater than 0 means the queue holds at least one command. Always returns True.
    ''' </summary>
    Public Function SMSInitialize() As Boolean Implements _NaNoProtocol.SMSInitialize
        ReDim matrCmdSMS(0)
        matrCmdSMS(0) = ""
        SMSInitialize = True
    End Function

    ''' <summary>
    ''' Joins the queued commands into frames of at most 148 characters and sends each frame through
    ''' WriteSerial. It then clears the queue and returns True. It returns False without sending
    ''' when the queue is empty, when another operation holds Busy, or when an exception is caught.
    ''' </summary>
    Public Function SendSMSCommands(Optional ByVal strDestination As String = "") As Boolean Implements _NaNoProtocol.SendSMSCommands
        Dim boolCrypt As Boolean
        Dim intRnd, intKey1, intKey2 As Integer
        Dim rndGen As Random
        Dim strSuffix As String
        ' The prefix is rebuilt just below, so a non-empty strDestination overrides the
        ' destination serial number in the frame header. The serial number inside the message body
        ' still comes from TCPIPDestSerialNo.
        Dim strPrefix As String = "S" & TCPIPDestSerialNo & "*"
        strSuffix = "*!"
        Dim strKey1, strKey2 As String
        Dim strCmds As String = ""
        intKey1 = 57
        intKey2 = 33
        strKey1 = "9"
        strKey2 = "!"
        rndGen = New Random()
        If strDestination <> "" Then
            strPrefix = "S" & strDestination & "*"
        Else
            strPrefix = "S" & TCPIPDestSerialNo & "*"
        End If
        boolCrypt = True
        SendSMSCommands = False
        Dim intIdx As Integer
        Try
            ' Only index 1 and later hold commands; the placeholder at index 0 is skipped here and
            ' in the loop.
            If UBound(matrCmdSMS, 1) > 0 Then
                ' Returns False without touching the queue if another operation has set Busy. The
                ' flag is set here and cleared on both the success path and the exception path.
                If Busy Then
                    Exit Function
                End If
                Busy = True
                If CommType = "TCPIP" Then
                    For intIdx = 1 To UBound(matrCmdSMS, 1)
                        ' Each command adds its length plus one "?" separator. Example with three
                        ' 60-character commands: the first gives 61 and the second gives 122, both
                        ' within 148. The third would give 183, so the 122-character batch is sent
                        ' and a new batch starts with the third command.
                        If Len(strCmds) + Len(matrCmdSMS(intIdx)) + 1 > 148 Then
                            TxMessage = strCmds
                            If boolCrypt Then
                                ' Random.Next excludes its upper bound, so positions 1 to Len-1 of
                                ' matrGoodSMSChar can be picked. Each key's numeric value is Asc
                                ' of the picked character, so the two header characters always
                                ' match the keys given to Cripto.
                                intRnd = rndGen.Next(1, Len(matrGoodSMSChar))
                                strKey1 = Mid(matrGoodSMSChar, intRnd, 1)
                                intKey1 = Asc(strKey1)
                                intRnd = rndGen.Next(1, Len(matrGoodSMSChar))
                                strKey2 = Mid(matrGoodSMSChar, intRnd, 1)
                                intKey2 = Asc(strKey2)
                                ' The body is destination serial + "M" + commands + closing "?",
                                ' so each command sits between "?" separators. It is encrypted
                                ' with the two keys, and "C" plus the two key characters is put in
                                ' front so the receiver can recover the keys.
                                TxMessage = TCPIPDestSerialNo & "M" & TxMessage & "?"
                                TxMessage = Cripto("", TxMessage, "", True, intKey1, intKey2, "", "")
                                TxMessage = "C" & strKey1 & strKey2 & TxMessage
                            Else
                                TxMessage = "D" & strKey1 & strKey2 & TCPIPDestSerialNo & "M" & TxMessage & "?"
                            End If
                            ' Wraps the body as "S" + destination + "*" ... "*!". TxMessage holds
                            ' the finished frame when WriteSerial is called.
                            TxMessage = strPrefix & TxMessage & strSuffix
                            WriteSerial(CommType)
                            Application.DoEvents()
                            ' The message loop is pumped and there is a three-second pause before
                            ' the next batch is built, so consecutive frames are spaced apart.
                            ' Only the loop batches wait; the final flush below does not.
                            Thread.Sleep(3000)
                            strCmds = ""
                            TxMessage = ""
                            ' The command that did not fit becomes the first entry of the new
                            ' batch, so no command is lost at a batch boundary.
                            strCmds = strCmds & "?" & matrCmdSMS(intIdx)
                        Else
                            strCmds = strCmds & "?" & matrCmdSMS(intIdx)
                        End If
                    Next
                    TxMessage = ""
                    ' Sends whatever is left after the loop with the same framing, so the last
                    ' batch is always sent, even one holding a single command.
                    If Len(strCmds) > 0 Then
                        TxMessage = strCmds
                        If boolCrypt Then
                            intRnd = rndGen.Next(1, Len(matrGoodSMSChar))
                            strKey1 = Mid(matrGoodSMSChar, intRnd, 1)
                            intKey1 = Asc(strKey1)
                            intRnd = rndGen.Next(1, Len(matrGoodSMSChar))
                            strKey2 = Mid(matrGoodSMSChar, intRnd, 1)
                            intKey2 = Asc(strKey2)
                            TxMessage = TCPIPDestSerialNo & "M" & TxMessage & "?"
                            TxMessage = Cripto("", TxMessage, "", True, intKey1, intKey2, "", "")
                            TxMessage = "C" & strKey1 & strKey2 & TxMessage
                        Else
                            TxMessage = "D" & strKey1 & strKey2 & TCPIPDestSerialNo & "M" & TxMessage & "?"
                        End If
                        TxMessage = strPrefix & TxMessage & strSuffix
                        WriteSerial(CommType)
                        strCmds = ""
                    End If
                Else
                    ' On non-TCPIP links nothing is sent, but the queue is still cleared below and
                    ' the method returns True.
                    Application.DoEvents()
                End If
                ' The queue is cleared only after a successful pass. After an exception the
                ' commands stay queued for another attempt, unless TCPIPDestSerialNo is set in
                ' between.
                SMSInitialize()
                Busy = False
                SendSMSCommands = True
            Else
                Application.DoEvents()
            End If
        Catch ex As Exception
            ' Busy is released so later calls are not blocked. The return value stays False, set
            ' before the Try.
            Busy = False
            If boolShowError Then
                MsgBox(ex.Message, MsgBoxStyle.OkOnly)
            End If
        End Try
    End Function

    Public Function GetFw() As String Implements _NaNoProtocol.GetFw
        If CommType = "TCPIP" Then
            Dim strDestSN As String = TCPIPDestSerialNo
            Dim strMySN As String = TCPIPMySerialNo
            GetFw = privGetFw(strDestSN, strMySN)
        Else
            GetFw = privGetFw("", "")
        End If
    End Function

    Public Function GetSerialNo() As String Implements _NaNoProtocol.GetSerialNo
        If CommType = "TCPIP" Then
            Dim strDestSN As String = TCPIPDestSerialNo
            Dim strMySN As String = TCPIPMySerialNo
            GetSerialNo = privGetSerialNo(strDestSN, strMySN)
        Else
            GetSerialNo = privGetSerialNo("", "")
        End If
    End Function

    Public Function GetClock() As String Implements _NaNoProtocol.GetClock
        If CommType = "TCPIP" Then
            Dim strDestSN As String = TCPIPDestSerialNo
            Dim strMySN As String = TCPIPMySerialNo
            GetClock = privGetClock(strDestSN, strMySN)
        Else
            GetClock = privGetClock("", "")
        End If
    End Function

    ''' <summary>
    ''' All eight clock fields go to privSetClock unchanged; this wrapper does no range checks.
    ''' </summary>
    Public Function SetClock(ByVal DD As Integer, ByVal MM As Integer, ByVal YY As Integer, ByVal HH As Integer, ByVal NN As Integer, ByVal SS As Integer, ByVal WW As Integer, ByVal FF As String) As Boolean Implements _NaNoProtocol.SetClock
        If CommType = "TCPIP" Then
            Dim strDestSN As String = TCPIPDestSerialNo
            Dim strMySN As String = TCPIPMySerialNo
            SetClock = privSetClock(DD, MM, YY, HH, NN, SS, WW, FF, strDestSN, strMySN)
        Else
            SetClock = privSetClock(DD, MM, YY, HH, NN, SS, WW, FF, "", "")
        End If
    End Function

    Public Function GetReadingsNo() As String Implements _NaNoProtocol.GetReadingsNo
        If CommType = "TCPIP" Then
            Dim strDestSN As String = TCPIPDestSerialNo
            Dim strMySN As String = TCPIPMySerialNo
            GetReadingsNo = privGetReadingsNo(strDestSN, strMySN)
        Else
            GetReadingsNo = privGetReadingsNo("", "")
        End If
    End Function

    Public Function GetReadings() As String Implements _NaNoProtocol.GetReadings
        If CommType = "TCPIP" Then
            Dim strDestSN As String = TCPIPDestSerialNo
            Dim strMySN As String = TCPIPMySerialNo
            GetReadings = privGetReadings(strDestSN, strMySN)
        Else
            GetReadings = privGetReadings("", "")
        End If
    End Function

    Public Function GetReadingMode() As String Implements _NaNoProtocol.GetReadingMode
        If CommType = "TCPIP" Then
            Dim strDestSN As String = TCPIPDestSerialNo
            Dim strMySN As String = TCPIPMySerialNo
            GetReadingMode = privGetReadingMode(strDestSN, strMySN)
        Else
            GetReadingMode = privGetReadingMode("", "")
        End If
    End Function

    ''' <summary>
    ''' Both switches go to the private method unchanged, followed by the same pair of serial
    ''' numbers as in the other wrappers.
    ''' </summary>
    Public Function SetReadingMode(ByVal InOutReadingON As Boolean, ByVal WithMessagesReadingOn As Boolean) As Boolean Implements _NaNoProtocol.SetReadingMode
        If CommType = "TCPIP" Then
            Dim strDestSN As String = TCPIPDestSerialNo
            Dim strMySN As String = TCPIPMySerialNo
            SetReadingMode = privSetReadingMode(InOutReadingON, WithMessagesReadingOn, strDestSN, strMySN)
        Else
            SetReadingMode = privSetReadingMode(InOutReadingON, WithMessagesReadingOn, "", "")
        End If
    End Function

    Public Function GetMessages() As String Implements _NaNoProtocol.GetMessages
        If CommType = "TCPIP" Then
            Dim strDestSN As String = TCPIPDestSerialNo
            Dim strMySN As String = TCPIPMySerialNo
            GetMessages = privGetMessages(strDestSN, strMySN)
        Else
            GetMessages = privGetMessages("", "")
        End If
    End Function

    ''' <summary>
    ''' The message text goes to privSetMessages2 as given; any length or format limit is applied
    ''' there, not here.
    ''' </summary>
    Public Function SetMessages2(ByVal strMessages As String) As Boolean Implements _NaNoProtocol.SetMessages2
        If CommType = "TCPIP" Then
            Dim strDestSN As String = TCPIPDestSerialNo
            Dim strMySN As String = TCPIPMySerialNo
            SetMessages2 = privSetMessages2(strMessages, strDestSN, strMySN)
        Else
            SetMessages2 = privSetMessages2(strMessages, "", "")
        End If
    End Function

    Public Function GetLanguage() As String Implements _NaNoProtocol.GetLanguage
        If CommType = "TCPIP" Then
            Dim strDestSN As String = TCPIPDestSerialNo
            Dim strMySN As String = TCPIPMySerialNo
            GetLanguage = privGetLanguage(strDestSN, strMySN)
        Else
            GetLanguage = privGetLanguage("", "")
        End If
    End Function

    Public Function SetLanguage(ByVal strLanguage As String) As Boolean Implements _NaNoProtocol.SetLanguage
        If CommType = "TCPIP" Then
            Dim strDestSN As String = TCPIPDestSerialNo
            Dim strMySN As String = TCPIPMySerialNo
            SetLanguage = privSetLanguage(strLanguage, strDestSN, strMySN)
        Else
            SetLanguage = privSetLanguage(strLanguage, "", "")
        End If
    End Function

    Public Function GetDSTSettings() As String Implements _NaNoProtocol.GetDSTSettings
        If CommType = "TCPIP" Then
            Dim strDestSN As String = TCPIPDestSerialNo
            Dim strMySN As String = TCPIPMySerialNo
            GetDSTSettings = privGetDSTSettings(strDestSN, strMySN)
        Else
            GetDSTSettings = privGetDSTSettings("", "")
        End If
    End Function

    ''' <summary>
    ''' The DST fields are strings and go to the private method unchanged, so their format is
    ''' checked there and not here.
    ''' </summary>
    Public Function SetDSTSettings(ByVal boolDSTEnabled As Boolean, ByVal strDSTDeltaT As String, ByVal strStartWeekday As String, ByVal strStartHH As String, ByVal strStartMM As String, ByVal strStartWeekNo As String, ByVal strEndWeekday As String, ByVal strEndHH As String, ByVal strEndMM As String, ByVal strEndWeekNo As String) As Boolean Implements _NaNoProtocol.SetDSTSettings
        If CommType = "TCPIP" Then
            Dim strDestSN As String = TCPIPDestSerialNo
            Dim strMySN As String = TCPIPMySerialNo
            SetDSTSettings = privSetDSTSettings(boolDSTEnabled, strDSTDeltaT, strStartWeekday, strStartHH, strStartMM, strStartWeekNo, strEndWeekday, strEndHH, strEndMM, strEndWeekNo, strDestSN, strMySN)
        Else
            SetDSTSettings = privSetDSTSettings(boolDSTEnabled, strDSTDeltaT, strStartWeekday, strStartHH, strStartMM, strStartWeekNo, strEndWeekday, strEndHH, strEndMM, strEndWeekNo, "", "")
        End If
    End Function

    ''' <summary>
    ''' This wrapper asks for no confirmation; the delete request goes out as soon as it is called.
    ''' </summary>
    Public Function DeleteReadings() As Boolean Implements _NaNoProtocol.DeleteReadings
        If CommType = "TCPIP" Then
            Dim strDestSN As String = TCPIPDestSerialNo
            Dim strMySN As String = TCPIPMySerialNo
            DeleteReadings = privDeleteReadings(strDestSN, strMySN)
        Else
            DeleteReadings = privDeleteReadings("", "")
        End If
    End Function

    Public Function GetDisplayDateTimeFormat() As String Implements _NaNoProtocol.GetDisplayDateTimeFormat
        If CommType = "TCPIP" Then
            Dim strDestSN As String = TCPIPDestSerialNo
            Dim strMySN As String = TCPIPMySerialNo
            GetDisplayDateTimeFormat = privGetDisplayDateTimeFormat(strDestSN, strMySN)
        Else
            GetDisplayDateTimeFormat = privGetDisplayDateTimeFormat("", "")
        End If
    End Function

    Public Function SetDisplayDateTimeFormat(ByVal strDateTimeFormat As String) As Boolean Implements _NaNoProtocol.SetDisplayDateTimeFormat
        If CommType = "TCPIP" Then
            Dim strDestSN As String = TCPIPDestSerialNo
            Dim strMySN As String = TCPIPMySerialNo
            SetDisplayDateTimeFormat = privSetDisplayDateTimeFormat(strDateTimeFormat, strDestSN, strMySN)
        Else
            SetDisplayDateTimeFormat = privSetDisplayDateTimeFormat(strDateTimeFormat, "", "")
        End If
    End Function

    Public Function GetUtcOrLocalTime() As String Implements _NaNoProtocol.GetUtcOrLocalTime
        If CommType = "TCPIP" Then
            Dim strDestSN As String = TCPIPDestSerialNo
            Dim strMySN As String = TCPIPMySerialNo
            GetUtcOrLocalTime = privGetUtcOrLocalTime(strDestSN, strMySN)
        Else
            GetUtcOrLocalTime = privGetUtcOrLocalTime("", "")
        End If
    End Function

    Public Function SetUtcOrLocalTime(ByVal strUtcOrLocalTime As String) As Boolean Implements _NaNoProtocol.SetUtcOrLocalTime
        If CommType = "TCPIP" Then
            Dim strDestSN As String = TCPIPDestSerialNo
            Dim strMySN As String = TCPIPMySerialNo
            SetUtcOrLocalTime = privSetUtcOrLocalTime(strUtcOrLocalTime, strDestSN, strMySN)
        Else
            SetUtcOrLocalTime = privSetUtcOrLocalTime(strUtcOrLocalTime, "", "")
        End If
    End Function

    ''' <summary>
    ''' Returns the private result unchanged; like the others, it uses empty serial numbers on
    ''' non-TCPIP links.
    ''' </summary>
    Public Function Reboot() As Boolean Implements _NaNoProtocol.Reboot
        If CommType = "TCPIP" Then
            Dim strDestSN As String = TCPIPDestSerialNo
            Dim strMySN As String = TCPIPMySerialNo
            Reboot = privReboot(strDestSN, strMySN)
        Else
            Reboot = privReboot("", "")
        End If
    End Function

    ''' <summary>
    ''' Succeeds only when the reply is exactly "APLOK". With boolForSMS under TCPIP the command is
    ''' queued instead of sent, and success is assumed at once.
    ''' </summary>
    Public Function ApplyLastSettings(Optional ByVal boolForSMS As Boolean = False) As Boolean Implements _NaNoProtocol.ApplyLastSettings
        Dim strRisposta As String = ""
        If CommType = "TCPIP" Then
            Dim strDestSN As String = TCPIPDestSerialNo
            Dim strMySN As String = TCPIPMySerialNo
            If boolForSMS Then
                ' Grows the queue by one while keeping earlier entries. The command is
                ' CharUsedForComm followed by "=APL" and is sent on the next SendSMSCommands call.
                ReDim Preserve matrCmdSMS(UBound(matrCmdSMS, 1) + 1)
                matrCmdSMS(UBound(matrCmdSMS, 1)) = CharUsedForComm & "=APL"
                strRisposta = "APLOK"
            Else
                strRisposta = cmdAPL(CommType, strDestSN, strMySN)
            End If
        Else
            ' On non-TCPIP links boolForSMS is ignored and cmdAPL runs directly with empty type
            ' and serial arguments.
            strRisposta = cmdAPL("", "", "")
        End If
        If strRisposta = "APLOK" Then
            ApplyLastSettings = True
        Else
            ApplyLastSettings = False
        End If
    End Function

#End Region


#Region "Funzioni di Libreria WINDOWS INI"

    ''' <summary>
    ''' Win32 INI reader. Auto lets the runtime choose ANSI or Unicode marshalling. The caller must
    ''' pass lpReturnedString already filled to at least nSize characters, and the return value is
    ''' the number of characters copied.
    ''' </summary>
    Private Declare Auto Function GetPrivateProfileString Lib "kernel32.dll" (ByVal lpApplicationName As String, ByVal lpKeyName As String, _
        ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Int32, ByVal lpFileName As String) As Int32

    ''' <summary>
    ''' Win32 INI writer. It returns nonzero on success and writes lpString under the given section
    ''' and key of lpFileName.
    ''' </summary>
    Private Declare Auto Function WritePrivateProfileString Lib "kernel32.dll" (ByVal lpApplicationName As String, ByVal lpKeyName As String, _
        ByVal lpString As String, ByVal lpFileName As String) As Int32
#End Region


End Class
