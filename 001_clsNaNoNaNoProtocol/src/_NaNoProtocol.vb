' Declares the COM-visible contract for driving a NaNo unit. It covers connecting over a local
' serial port or a TCP/IP host, sending raw commands, and reading and writing device settings such
' as clock, readings, phone books, GPRS and alert parameters. Most getters return a String and
' most setters and actions return a Boolean, so COM callers only handle simple types.
' SerialCOMStreaming is the exception, handing out a clsSerialCOMStreaming list. The interface
' itself imposes no call order; that is left to the implementing class.
Imports System.IO
Imports System.IO.Ports
Imports System.ComponentModel
Imports System.Runtime.InteropServices

''' <summary>
''' InterfaceIsIDispatch means COM clients reach these members only through late-bound IDispatch
''' calls by name, so automation clients such as scripts can drive the implementation.
''' </summary>
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _NaNoProtocol
    Property ShowErrors() As Boolean

    Property AutoKeepConnection() As Boolean

    ''' <summary>
    ''' DeviceSN, DeviceFw and DeviceType are read-only here; GetSerialNo, GetFw and GetNaNoType are
    ''' separate function members, each also returning a String.
    ''' </summary>
    ReadOnly Property DeviceSN() As String

    ReadOnly Property DeviceFw() As String

    ReadOnly Property DeviceType() As String

    '------------------------------------------
    'Network Parameters
    '------------------------------------------
    Property TCPIPMySerialNo() As String

    ''' <summary>
    ''' No connect or send member takes a serial number as a parameter, so TCPIPMySerialNo and
    ''' TCPIPDestSerialNo are the only way this interface supplies one.
    ''' </summary>
    Property TCPIPDestSerialNo() As String


    ''' <summary>
    ''' TCPIPUpdateDeviceList returns only a Boolean, so a caller refreshes with that function and
    ''' then reads the list through this read-only String property.
    ''' </summary>
    ReadOnly Property TCPIPDeviceList() As String

    Function TCPIPUpdateDeviceList() As Boolean

    ''' <summary>
    ''' NetworkConnect has no parameters, so the host, Integer port and receive timeout it uses must
    ''' be set through these properties before calling it.
    ''' </summary>
    Property TCPIPNetworkHost() As String

    Property TCPIPNetworkPort() As Integer

    Property TCPIPNetworkRxTimeOut() As Integer

    ''' <summary>
    ''' These mirror SerialConnect and SerialDisconnect, and IsTCPIPConnected is the separate
    ''' Boolean query for the network side.
    ''' </summary>
    Function NetworkConnect() As Boolean

    Function NetworkDisconnect() As Boolean

    '------------------------------------------
    'Serial communication
    '------------------------------------------
    Property LocalSerialCOMPort() As String

    Property RxTimeOut() As Integer

    ''' <summary>
    ''' Like NetworkConnect, SerialConnect takes no arguments; the port name arrives through
    ''' LocalSerialCOMPort, and RxTimeOut is kept apart from TCPIPNetworkRxTimeOut.
    ''' </summary>
    Function SerialConnect() As Boolean

    Function SerialDisconnect() As Boolean

    Function SMSInitialize() As Boolean

    ''' <summary>
    ''' strDestination is optional; ApplyLastSettings, SetGPRSSettings and SetGPRS_P2PModeParameters
    ''' also carry an optional SMS flag defaulting to False.
    ''' </summary>
    Function SendSMSCommands(Optional ByVal strDestination As String = "") As Boolean

    '------------------------------------------
    'Send a command
    '------------------------------------------
    Function SendCommand(ByVal strCommand As String) As String

    '------------------------------------------
    'Reboot machine
    '------------------------------------------
    Function Reboot() As Boolean

    '------------------------------------------
    'Getbatteryinfo
    '------------------------------------------
    Function GetBatteryInfo() As String

    '------------------------------------------
    'Apply settings sent last time
    '------------------------------------------
    Function ApplyLastSettings(Optional ByVal boolForSMS As Boolean = False) As Boolean

    '------------------------------------------
    'Leggiamo formato display data/ora
    '------------------------------------------
    Function GetDisplayDateTimeFormat() As String

    '------------------------------------------
    'Settiamo nuovo formato display data/ora
    '------------------------------------------
    Function SetDisplayDateTimeFormat(ByVal strDateTimeFormat As String) As Boolean

    '------------------------------------------
    'Legge se il NaNo stà lavorando in UTC o in UTC+1
    '------------------------------------------
    Function GetUtcOrLocalTime() As String

    '------------------------------------------
    'Setta il NaNo a lavorare in UTC o UTC+1
    '------------------------------------------
    Function SetUtcOrLocalTime(ByVal strUtcOrLocalTime As String) As Boolean

    '------------------------------------------
    'Check if the device is busy
    '------------------------------------------
    Function IsBusy() As Boolean

    '------------------------------------------
    'Check if the device is making a dump
    '------------------------------------------
    Function IsMakingDump() As Boolean

    '------------------------------------------
    'Stop The Dump
    '------------------------------------------
    Function StopTheDump() As Boolean

    '------------------------------------------
    'Check if serial or network data Tx are in progress
    '------------------------------------------
    Function IsTxON() As Boolean

    '------------------------------------------
    'Check if serial or network data Rx are in progress
    '------------------------------------------
    Function IsRxON() As Boolean

    '------------------------------------------
    'Check if TCPIP is open
    '------------------------------------------
    Function IsTCPIPConnected() As Boolean

    '------------------------------------------
    'Keep the connection
    '------------------------------------------
    Function KeepConnection() As Boolean
    

    '------------------------------------------
    'Read firmware version
    '------------------------------------------
    Function GetFw() As String


    '------------------------------------------
    'Read Serial Number
    '------------------------------------------
    Function GetSerialNo() As String

    '------------------------------------------
    'Read Clock value from NaNo's clock
    '------------------------------------------
    Function GetClock() As String

    '------------------------------------------
    'Setting new date/time into the clock
    '------------------------------------------
    Function SetClock(ByVal DD As Integer, ByVal MM As Integer, ByVal YY As Integer, ByVal HH As Integer, ByVal NN As Integer, ByVal SS As Integer, ByVal WW As Integer, ByVal FF As String) As Boolean

    '------------------------------------------
    'Read readings no. from NaNo memory
    '------------------------------------------
    Function GetReadingsNo() As String

    '------------------------------------------
    'Read readings from NaNo memory
    '------------------------------------------
    Function GetReadings() As String

    '------------------------------------------
    'Read reading mode from NaNo
    '------------------------------------------
    Function GetReadingMode() As String

    '------------------------------------------
    'Set Reading Mode
    '------------------------------------------
    Function SetReadingMode(ByVal InOutReadingON As Boolean, ByVal WithMessagesReadingOn As Boolean) As Boolean


    '------------------------------------------
    'Read Messages
    '------------------------------------------
    Function GetMessages() As String

    '------------------------------------------
    'Set Messages
    '------------------------------------------
    Function SetMessages(ByVal Messages As String()) As Boolean
    ''' <summary>
    ''' Takes the messages as one String instead of the String array SetMessages takes; the
    ''' interface does not fix how that string is divided.
    ''' </summary>
    Function SetMessages2(ByVal strMessages As String) As Boolean

    '------------------------------------------
    'Getlanguage
    '------------------------------------------
    Function GetLanguage() As String

    '------------------------------------------
    'SetLanguage
    '------------------------------------------
    Function SetLanguage(ByVal strLanguage As String) As Boolean

    '------------------------------------------
    'Daylight saving time settings
    '------------------------------------------
    Function GetDSTSettings() As String

    ''' <summary>
    ''' Only the enable flag is typed; the shift amount and both the start and end points (weekday,
    ''' hour, minute, week number) arrive as strings, so any range checking is up to the
    ''' implementation.
    ''' </summary>
    Function SetDSTSettings(ByVal boolDSTEnabled As Boolean,
                            ByVal strDSTDeltaT As String,
                            ByVal strStartWeekday As String,
                            ByVal strStartHH As String,
                            ByVal strStartMM As String,
                            ByVal strStartWeekNo As String,
                            ByVal strEndWeekday As String,
                            ByVal strEndHH As String,
                            ByVal strEndMM As String,
                            ByVal strEndWeekNo As String) As Boolean

    '------------------------------------------
    'Delete readings from NaNo memory and SIM
    '------------------------------------------
    Function DeleteReadings() As Boolean

    '------------------------------------------
    'MakeDump
    '------------------------------------------
    Function MakeDumpFile(ByVal strDumpFileName As String) As String

    '------------------------------------------
    'View mkaped dumpfile
    '------------------------------------------
    Function OpenDumpFile(ByVal strSourceDumpFileNameWithPath As String, ByVal strDestinationDumpFileNameWithPath As String) As String

    '------------------------------------------
    'Restore Readings from a dump file to a NaNo
    '------------------------------------------
    Function ReadingsRestore(ByVal intReadingsNoToRestore As Integer) As Boolean

    '------------------------------------------
    'Get backup events list from the machine memory
    '------------------------------------------
    Function GetBackUpEvents(Optional ByVal strFWVersion As String = "") As String

    '------------------------------------------
    'Get last GPS events positions
    '------------------------------------------
    Function GetLastGPSPositions(ByVal NumToFind As Integer) As String

    '------------------------------------------
    'Get last GPS single event position
    '------------------------------------------
    Function GetLastSingleGPSPosition() As String

    '------------------------------------------
    'Leggiamo il tipo di NaNo
    '------------------------------------------
    Function GetNaNoType() As String

    '------------------------------------------
    'Funzione per la gestione della NaNoPhoneBook
    '------------------------------------------

    Function GetNaNoPhoneBook(Optional ByVal position As Integer = 0) As String

    ''' <summary>
    ''' The NaNo phone book is written whole as a String array or per entry with an Integer
    ''' position, and SetWTPhoneBookTCP takes the same number and position pair as
    ''' SetNaNoPhoneBookItem.
    ''' </summary>
    Function SetNaNoPhoneBook(ByVal matrPhoneBook As String()) As Boolean

    Function SetWTPhoneBookTCP(ByVal phoneNumber As String, ByVal position As Integer) As Boolean

    Function SetNaNoPhoneBookItem(ByVal phoneNumber As String, ByVal position As Integer) As Boolean

    Function GetNaNoSIMNumber() As String

    Function SetNaNoSIMNumber(ByVal strSIMNumber As String) As Boolean

    Function GetSIMPhoneBook() As String

    ''' <summary>
    ''' Add takes no position, while Edit and Delete address an entry through strPos, a String,
    ''' unlike the Integer positions of the NaNo phone book members; intFastButton defaults to 0.
    ''' </summary>
    Function AddSIMPhoneBookItem(ByVal strSIMNumber As String,
                                 ByVal strItemDescription As String,
                                 Optional ByVal intFastButton As Integer = 0) As Boolean

    Function EditSIMPhoneBookItem(ByVal strPos As String,
                                  ByVal strSIMNumber As String,
                                  ByVal strItemDescription As String,
                                  Optional ByVal intFastButton As Integer = 0) As Boolean

    Function DeleteSIMPhoneBookItem(ByVal strPos As String) As Boolean

    ''' <summary>
    ''' Rings and alert retries are read as strings but written as Integers, so a caller
    ''' round-tripping a value must parse the getter's result.
    ''' </summary>
    Function GetRingsBeforeNextNo() As String

    Function GetAlertsRetriesNo() As String

    Function SetRingsBeforeNextNo(ByVal intRings As Integer) As Boolean

    Function SetAlertsRetriesNo(ByVal intRetries As Integer) As Boolean

    Function GetSMSAlertsSettings() As String

    ''' <summary>
    ''' All three switches are set in one call, so changing one means supplying the other two as
    ''' well.
    ''' </summary>
    Function SetSMSAlertsSettings(ByVal boolserverMode As Boolean, ByVal boolWithGoogleLink As Boolean, ByVal boolWithLastPoints As Boolean) As Boolean

    Function GetSMSAlertsText() As String

    Function SetSMSAlertsText(ByVal strBattery As String) As Boolean

    Function GetGPRSSettings() As String

    ''' <summary>
    ''' Two schedules are described, one by readings count and one by time, each with its own ON
    ''' flag; counts, times and the mode travel as strings.
    ''' </summary>
    Function SetGPRSSettings(ByVal GPRSMode As String,
                             ByVal boolScheduleByReadingsON As Boolean,
                             ByVal strReadingsNo As String,
                             ByVal boolScheduleByTimeON As Boolean,
                             ByVal strTimeMode As String,
                             ByVal strTimeValue As String,
                             ByVal strStartTime As String,
                             Optional ByVal boolSMS As Boolean = False) As Boolean

    ''' <summary>
    ''' The only Get function here that returns an Integer, matching the Integer its setter takes.
    ''' </summary>
    Function GetGPRSFailurePhoneNoID() As Integer

    Function SetGPRSFailurePhoneNoID(ByVal intPhoneNoID As Integer) As Boolean

    Function GetGPRSReservedTag() As String

    Function SetGPRSReservedTag(ByVal strReservedTag As String) As Boolean


    ''' <summary>
    ''' The P2P and FTP parameter sets share the APN name, user and password and differ in server
    ''' details, FTP adding its own user and password.
    ''' </summary>
    Function GetGPRS_P2PModeParameters() As String

    Function GetGPRS_FTPModeParameters() As String

    ''' <summary>
    ''' The backup address and port are optional, so a caller may set only the primary server.
    ''' </summary>
    Function SetGPRS_P2PModeParameters(ByVal strAPNName As String,
                                       ByVal strAPNUser As String,
                                       ByVal strAPNPwd As String,
                                       ByVal strServerP2PIPAddress As String,
                                       ByVal strServerP2PPort As String,
                                       Optional ByVal strServerP2PIPAddressBackup As String = "",
                                       Optional ByVal strServerP2PPortBackup As String = "",
                                       Optional ByVal boolForSMS As Boolean = False) As Boolean


    Function SetGPRS_FTPModeParameters(ByVal strAPNName As String,
                                       ByVal strAPNUser As String,
                                       ByVal strAPNPwd As String,
                                       ByVal strServerFTPIPAddress As String,
                                       ByVal strServerFTPPort As String,
                                       ByVal strFTPUser As String,
                                       ByVal strFTPPwd As String) As Boolean


    Function GetBatteryAlertSettings() As String

    Function SetBatteryAlertSettings(ByVal boolSMSLowBatteryAlertON As Boolean, ByVal boolGPRSLowBatteryAlertON As Boolean) As Boolean


    Function GetBatteryAlertSMSPhoneNoID() As String

    Function SetBatteryAlertSMSPhoneNoID(ByVal intPhoneNoID_1 As Integer,
                                         ByVal intPhoneNoID_2 As Integer,
                                         ByVal intPhoneNoID_3 As Integer,
                                         ByVal intPhoneNoID_4 As Integer) As Boolean

    Function GetAcousticSignalsProfile() As String

    Function SetAcousticSignalsProfile(ByVal strValue As String) As Boolean


    Function SetDisplayMessage(ByVal strMessage As String) As String

    ''' <summary>
    ''' Returns the reply through ByRef strResponse and the outcome as the Boolean result, whereas
    ''' SendCommand returns the reply string directly.
    ''' </summary>
    Function ServiceCommand(ByVal strCommand As String, ByRef strResponse As String) As Boolean

    Function GetTagList() As String

    Function SetTagList(ByVal strTagList As String) As Boolean

    Function ClearTagList() As Boolean

    Function MakeConfigFile(ByVal strConfigDestinationFileNameWithPath As String) As Boolean

    Function LoadConfigFile(ByVal strConfigSourceFileNameWithPath As String) As Boolean

    ''' <summary>
    ''' SerialCOMStreaming is read-only, so callers reach the list's entries but cannot replace the
    ''' object through this interface.
    ''' </summary>
    Property UseSerialCOMStreaming() As Boolean

    'Delle properties permettono di accedere ad un oggetto non al dimensionamento...
    ReadOnly Property SerialCOMStreaming() As clsSerialCOMStreaming

    ''' <summary>
    ''' The one member declared as a Sub, returning nothing.
    ''' </summary>
    Sub ClearSerialCOMStreaming()

    Function SendCOMStreaming(ByVal strCommand As String) As Boolean

    Function GetGSM_GPRS_RadioUse() As String

    ''' <summary>
    ''' The radio use is read back as a String but set with a single Boolean.
    ''' </summary>
    Function SetGSM_GPRS_RadioUse(ByVal boolGSMOn As Boolean) As Boolean

End Interface
