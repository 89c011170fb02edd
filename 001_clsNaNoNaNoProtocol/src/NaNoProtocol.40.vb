' Holds the shared state of the NaNoProtocol device link and a few of its operations: three serial
' ports and a TCP client, lookup tables of time zones, date formats and character sets, and
' hexadecimal EEPROM address and length pairs for device settings. Every device exchange first
' takes the Busy flag through TryTakeBusy and clears it on each exit path, including Catch, so
' only one exchange runs at a time. The constructor wires two System.Timers timers, and the
' keep-alive tick sends a short packet on each open link every ten seconds and stops itself once
' no link is open. The GSM radio getter and setter follow the usual pattern: take Busy, send a
' command through a cmd helper, check the reply prefix, then release Busy.
Imports System.Threading
Imports System.Net.Sockets
Imports System.IO.Ports

Partial Public Class NaNoProtocol
    Implements _NaNoProtocol

    Dim Eprom_StartPos_1 As Integer = 14
    Dim Eprom_EndPos_1 As Integer = 0
    Dim Eprom_StartPos_2 As Integer = 14
    Dim Eprom_EndPos_2 As Integer = 0
    Dim privDeviceSN As String = ""
    Dim privDeviceFw As String = ""
    Dim privDeviceType As String = ""
    Dim boolShowError As Boolean = False
    ''' <summary>
    ''' Language manager that reads its texts from files in the application's startup folder, with
    ''' English as the starting language.
    ''' </summary>
    Dim LM As LowLevel.LanguageManager = New LowLevel.LanguageManager(LowLevel.enumLanguageMode.File, LowLevel.enumLanguage.English, System.Windows.Forms.Application.StartupPath)

    Dim MaxNumReturnedBkUp As Integer = 70
    ''' <summary>
    ''' Prefix put in front of serial commands; the keep-alive tick builds its serial packet as this
    ''' character followed by "=ZZ", giving "*=ZZ".
    ''' </summary>
    Private CharUsedForComm As String = "*"
    Private CnstIntFwNewVersion As Integer = 500
    Dim strLocalSerialCOMPort As String = ""
    Dim privRxTimeOut As Integer = 1
    Dim privTCPIPNetworkRxTimeOut As Integer = 10
    Dim ConfiguratorSerialNo As String = ""
    Dim DestinationSerialNo As String = ""
    Dim privAutoKeepConnection As Boolean = False

    Dim _boolUseCOMStreaming As Boolean = False
    Dim _lstCOMStreaming As New clsSerialCOMStreaming

    Dim listaDevice As String = "" 'conterrà tutte le configurazioni.
    Dim matr0() As Integer = New Integer() {32, 31, 30, 29, 28, 27, 26, 25, 24, 23, 22, 21}
    Dim matr1() As Integer = New Integer() {19, 18, 17, 16, 15, 14, 20, 12, 11, 10, 9, 8, 7, 6, 5, 4, 3, 2, 1}
    Dim matr2() As Integer = New Integer() {49, 50, 51}
    Dim matr3() As Integer = New Integer() {52, 53, 54, 55, 56, 57, 48, 97, 66, 99, 68, 101, 70, 103, 72, 105, 74, 107, 76, 109, 78, 111, 80, 113, 82, 115, 84}
    Dim matr4() As Integer = New Integer() {117, 86, 119, 88, 121, 90, 39, 65, 98, 67, 100, 69, 102, 71, 104, 73, 106, 75, 108, 77, 110, 79, 112, 81, 114, 83}
    Dim matr5() As Integer = New Integer() {96, 95, 94, 93, 92, 91}
    Dim matr6() As Integer = New Integer() {116, 85, 118, 87, 120, 89, 122, 58, 63, 59, 62, 60, 61, 33, 34, 35, 40, 42, 41, 43, 44, 45, 46, 47, 37, 38}
    Dim matr7() As Integer = New Integer() {255, 254, 253, 252, 251, 250, 249, 248, 247, 246, 245, 244, 243, 242, 241, 240, 239, 238, 237, 236, 235, 234, 233, 232, 231, 230, 229, 228, 227, 226, 225, 224, 223, 222, 221, 220, 219, 218, 217, 216, 215, 214, 213, 212, 211, 210, 209, 208, 207, 206, 205, 204, 203, 202, 201, 200, 199, 198, 197, 196, 195, 194, 193, 192, 191, 190, 189, 188, 187, 186, 185, 184, 183, 182, 181, 180, 179, 178, 177, 176, 175, 174, 173, 172, 171, 170, 169, 168, 167, 166, 165, 164, 163, 162, 161, 160, 159, 158, 157, 156, 155, 154, 153, 152, 151, 150, 149, 148, 147, 146, 145, 144, 143, 142, 141, 140, 139, 138, 137, 136, 135, 134, 133, 132, 131, 130, 129, 128, 127, 126, 125, 124, 123}
    Dim matrParameter() As Integer = New Integer() {1,
                                                    13,
                                                    14, 33,
                                                    33, 36,
                                                    37, 64,
                                                    65, 91,
                                                    91, 97,
                                                    97, 123,
                                                    123, 256}
    Dim strALL As String = ""
    Dim strAIU As String = ""
    ''' <summary>
    ''' Forty time zone labels in ascending order: indexes 0 to 14 are negative offsets, index 15 is
    ''' "GMT" and 16 to 39 are positive offsets.
    ''' </summary>
    Dim matrFuso() As String = New String() {"-12.00", "-11.00", "-10.00", "-09.30", "-09.00",
                                                               "-08.00", "-07.00", "-06.00", "-05.00", "-04.30",
                                                               "-04.00", "-03.30", "-03.00", "-02.00", "-01.00",
                                                               "GMT", "+01.00", "+02.00", "+03.00", "+03.30",
                                                               "+04.00", "+04.30", "+05.00", "+05.30", "+05.45",
                                                               "+06.00", "+06.30", "+07.00", "+08.00", "+08.45",
                                                               "+09.00", "+09.30", "+10.00", "+10.30", "+11.00",
                                                               "+11.30", "+12.00", "+12.45", "+13.00", "+13.45"}


    ''' <summary>
    ''' Matches matrFuso index for index, with "GMT " put before each offset, so one index selects
    ''' the same zone in either table; index 15 is plain "GMT" in both.
    ''' </summary>
    Dim matrFusoExt() As String = New String() {"GMT -12.00", "GMT -11.00", "GMT -10.00", "GMT -09.30", "GMT -09.00",
                                                               "GMT -08.00", "GMT -07.00", "GMT -06.00", "GMT -05.00", "GMT -04.30",
                                                               "GMT -04.00", "GMT -03.30", "GMT -03.00", "GMT -02.00", "GMT -01.00",
                                                               "GMT", "GMT +01.00", "GMT +02.00", "GMT +03.00", "GMT +03.30",
                                                               "GMT +04.00", "GMT +04.30", "GMT +05.00", "GMT +05.30", "GMT +05.45",
                                                               "GMT +06.00", "GMT +06.30", "GMT +07.00", "GMT +08.00", "GMT +08.45",
                                                               "GMT +09.00", "GMT +09.30", "GMT +10.00", "GMT +10.30", "GMT +11.00",
                                                               "GMT +11.30", "GMT +12.00", "GMT +12.45", "GMT +13.00", "GMT +13.45"}
    ''' <summary>
    ''' Four date layouts; code that has an index into this table gets the matching layout string.
    ''' </summary>
    Dim matrFormato() As String = New String() {"dd/mm/yy", "mm/dd/yy", "yy/mm/dd", "yy/dd/mm"}
    ''' <summary>
    ''' Besides the printable characters this set holds a line feed after "iy" and a carriage return
    ''' after "Ll"; the doubled quote is one literal quote character.
    ''' </summary>
    Dim strValidIraVal As String = "0Pp!1AQaq""2BRbr#3CScs4DTdt%5EUeu&6FVfv'7GWgw(8HXhx)9IYiy" + vbLf + "*:JZjz+;Kk,<Ll" + vbCr + "-=Mm.>Nn/?Oo"
    ''' <summary>
    ''' Holds the same characters as strValidIraVal with a leading space added and the line feed and
    ''' carriage return left out.
    ''' </summary>
    Dim matrGoodSMSChar As String = " 0Pp!1AQaq""2BRbr#3CScs4DTdt%5EUeu&6FVfv'7GWgw(8HXhx)9IYiy*:JZjz+;Kk,<Ll-=Mm.>Nn/?Oo"
    Dim CommType As String = ""
    Dim InternalCommP2P As Boolean = False
    Dim TimerMoreReadings As Integer = 2 'VAR serve per definire maggiore attesa per reti lente come UMTS.
    Dim IsNetOn As Boolean = False
    Dim IsGSMOn As Boolean = False
    ''' <summary>
    ''' Three independent serial links; the keep-alive tick picks one through WriteSerial2 with ""
    ''' for LocalSerialPort, "OUT" for OUTSerialPort and "IN" for INSerialPort, and uses "TCPIP" for
    ''' the TCP client.
    ''' </summary>
    Private WithEvents LocalSerialPort As New DisposableSerialPort
    Private WithEvents OUTSerialPort As New DisposableSerialPort
    Private WithEvents INSerialPort As New DisposableSerialPort
    Dim LocalCOMUsed As String = "" 'contiene il nome della COM utilizzata. Viene utilizzato come reference e bloccato. i successivi processi che useranno questa porta COM rimarranno in attesa (benchè Busy sia falso) 
    Dim OUTCOMUsed As String = ""
    Dim INCOMUsed As String = ""


    ''' <summary>
    ''' TCP link to a remote unit; the keep-alive tick checks its Connected state even when Busy is
    ''' held by another operation.
    ''' </summary>
    Dim TCPIPClient As New TcpClient()
    Dim TCPIPClientUsed As String = ""
    Dim TCPIPWTUsed As String = ""
    Dim TimerGetDataTCPIP As New System.Timers.Timer
    Dim TimerCOMIsOpenWT As New System.Timers.Timer

    ''' <summary>
    ''' Runs on a thread-pool thread each time TimerCOMIsOpenWT elapses, so it uses TryTakeBusy and
    ''' never waits for an exchange that is already running.
    ''' </summary>
    Private Sub TimerCOMIsOpenWT_Tick(sender As Object, e As System.EventArgs)
        Dim IsOpen As Boolean = False
        Try
            ' While another operation holds Busy, only the GPRS alive packet goes out over TCP,
            ' and the timer stays enabled so the next tick tries again.
            If Not TryTakeBusy() Then
                'if there is TCPIPWT open, send always an ALIVE packet.
                If TCPIPClient.Connected Then
                    TxMessageGPRSAlive = "X0000d"
                    WriteGPRSAlive()
                End If

                Exit Sub
            End If
            ' Turns the timer off while the packets go out so that a slow write cannot overlap the
            ' next tick; the timer is turned back on at the end only if a link was open.
            TimerCOMIsOpenWT.Enabled = False
            ' With auto-keep off, IsOpen is set to True so the timer keeps ticking without sending
            ' anything; with it on, the timer stops once every port is closed and the TCP client
            ' is disconnected.
            If privAutoKeepConnection Then
                If LocalSerialPort.IsOpen Then
                    TxMessage = CharUsedForComm + "=ZZ"
                    WriteSerial2("")
                    IsOpen = True
                End If
                If OUTSerialPort.IsOpen Then
                    TxMessage = CharUsedForComm + "=ZZ"
                    WriteSerial2("OUT")
                    IsOpen = True
                End If
                If INSerialPort.IsOpen Then
                    TxMessage = CharUsedForComm + "=ZZ"
                    WriteSerial2("IN")
                    IsOpen = True
                End If

                ' The TCP link gets "X0000d" instead of the serial "=ZZ" packet, the same text the
                ' busy path sends through WriteGPRSAlive.
                If TCPIPClient.Connected Then
                    TxMessage = "X0000d"
                    WriteSerial2("TCPIP")
                    IsOpen = True
                End If

            Else
                IsOpen = True
            End If

            ' Busy is released before the timer is enabled again, so the next tick can take it.
            Busy = False

            If IsOpen Then
                TimerCOMIsOpenWT.Enabled = True
            Else
                TimerCOMIsOpenWT.Enabled = False
            End If

        Catch ex As Exception
            Busy = False

            If IsOpen Then
                TimerCOMIsOpenWT.Enabled = True
            Else
                TimerCOMIsOpenWT.Enabled = False
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Both timers are only wired and given intervals here (100 ms for TCP data polling, 10 s for
    ''' keep-alive); a new System.Timers.Timer starts disabled, so other code has to enable them.
    ''' </summary>
    Public Sub New()
        AddHandler TimerGetDataTCPIP.Elapsed, AddressOf TimerGetDataTCPIP_Tick
        AddHandler TimerCOMIsOpenWT.Elapsed, AddressOf TimerCOMIsOpenWT_Tick

        TimerGetDataTCPIP.Interval = New TimeSpan(0, 0, 0, 0, 100).TotalMilliseconds

        TimerCOMIsOpenWT.Interval = New TimeSpan(0, 0, 0, 10, 0).TotalMilliseconds
    End Sub
#Region "Variables"
    Dim strTasto1 As String = "0"
    Dim strTasto2 As String = "0"

    Dim strMemoriaCrittata As String = ""
    Dim strTipoWTOrigine As String = ""
    Dim strTipoWTOrigineCrittato As String = ""

#Region "Lingue"
    Dim MaxTranslID As Integer = 0 'ID max usata dal programma
#End Region

    Dim LanguageSW As String = "EN" 'lingua da usare se non esiste una trad di una routine. By def.EN
    Dim MaxLenTrString As Integer = 500
#End Region

#Region "GPRS data"


    ''' <summary>
    ''' These limits match the EEPROM field lengths below: 50 for the APN and server IP, 20 for user
    ''' and password, 4 for the port.
    ''' </summary>
    Dim MaxLenGPRSNames As Long = 50 'Lunghezza consentita per tutti i parametri
    Dim MaxLenGPRSUsrPwds As Long = 20 'nomi utenti e pwd deve essere minore
    Dim MaxLenGPRSPort As Long = 4
    Dim NetworkRemoteHost As String = ""

#End Region

#Region "Properties Read only o write only"



#End Region

#Region "FLAGS che pilotano . ThreadPrincipale,; Thread che prende i dati; thread di sincronizzazioneTime, eventi ricezione WT"
    ''' <summary>
    ''' Single-exchange flag; it is taken only through TryTakeBusy or WaitAndTakeBusy, and the
    ''' holder clears it by plain assignment when done.
    ''' </summary>
    Dim Busy As Boolean = False
    Private ReadOnly BusyLock As New Object

    ''' <summary>
    ''' Checks and sets Busy inside one lock so two threads cannot both see it free and both take
    ''' it; returns False without waiting if it is already held.
    ''' </summary>
    Private Function TryTakeBusy() As Boolean
        SyncLock BusyLock
            If Busy Then
                Return False
            End If
            Busy = True
            Return True
        End SyncLock
    End Function

    ''' <summary>Waits, letting window messages run, until Busy is free, then takes it.</summary>
    Private Sub WaitAndTakeBusy()
        ' Polls about every millisecond with no time limit, so it does not return while the
        ' current holder leaves Busy set.
        Do Until TryTakeBusy()
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(1)
        Loop
    End Sub
    Dim RxON As Boolean = False
    Dim TxON As Boolean = False

#End Region

#Region "Variabili da mettere al posto dei messag box"
    Dim DumpIsON As Boolean = False
    Dim StopDump As Boolean = False


#End Region

    ''' <summary>
    ''' Public entry that only forwards to privGetGSM_GPRS_RadioUse; the result is "GSMON",
    ''' "GSMOFF", "ERROR" or an empty string.
    ''' </summary>
    Public Function GetGSM_GPRS_RadioUse() As String Implements _NaNoProtocol.GetGSM_GPRS_RadioUse
        Dim retValue As String
        retValue = privGetGSM_GPRS_RadioUse()
        Return retValue
    End Function
    ''' <summary>
    ''' Public entry that forwards to privSetGSM_GPRS_RadioUse; True means both the write and the
    ''' reboot were acknowledged.
    ''' </summary>
    Public Function SetGSM_GPRS_RadioUse(ByVal boolGSMOn As Boolean) As Boolean Implements _NaNoProtocol.SetGSM_GPRS_RadioUse
        Dim retValue As Boolean
        retValue = privSetGSM_GPRS_RadioUse(boolGSMOn)
        Return retValue
    End Function

    ''' <summary>
    ''' Returns an empty string when Busy is already held or an exception occurs, and "ERROR" when
    ''' the reply does not start with "YGG".
    ''' </summary>
    Private Function privGetGSM_GPRS_RadioUse() As String
        Dim retValue As String
        Dim strData As String
        Dim strResponse As String = ""
        strData = ""
        Dim strGSMStatus As String = "GSMOFF"
        retValue = ""
        Try
            If Not TryTakeBusy() Then
                Return retValue
            End If
            strResponse = cmdYGG(CommType, TCPIPDestSerialNo, TCPIPMySerialNo)
            If Mid(strResponse, 1, 3) = "YGG" Then
                ' Drops the first four characters of the reply; the flag is then the third
                ' character of the rest, which is the seventh of the reply, so "YGG?001" gives "1"
                ' and "GSMON".
                strData = Mid(strResponse, 5)
                If Mid(strData, 3, 1) = "0" Then
                    ' Any flag character other than "0" or "1" leaves the "GSMOFF" default.
                    strGSMStatus = "GSMOFF"
                ElseIf Mid(strData, 3, 1) = "1" Then
                    strGSMStatus = "GSMON"
                End If
                retValue = strGSMStatus
            Else
                retValue = "ERROR"
            End If
            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError Then
                MsgBox(ex.Message, MsgBoxStyle.OkOnly)
            End If
        End Try
        Return retValue
    End Function

    ''' <summary>
    ''' Returns False when Busy is held, when the write is not acknowledged, when the reboot is not
    ''' acknowledged, or on an exception.
    ''' </summary>
    Private Function privSetGSM_GPRS_RadioUse(ByVal boolGSMOn As Boolean) As Boolean
        Dim retValue As Boolean
        Dim strParam As String
        Dim strResponse As String = ""
        strParam = "00"
        retValue = False
        Try
            If Not TryTakeBusy() Then
                Return retValue
            End If
            ' Builds a three-character value whose third character is the radio flag, "001" to
            ' turn the radio on and "000" to turn it off, the same position the getter reads.
            strParam = "00"
            If boolGSMOn Then
                strParam += "1"
            Else
                strParam += "0"
            End If
            strResponse = cmdYGGW(strParam, CommType, TCPIPDestSerialNo, TCPIPMySerialNo)
            If Mid(strResponse, 1, 6) = "YGGWOK" Then
                ' The reboot is sent only after "YGGWOK"; a rejected write skips it and falls
                ' through with False.
                strResponse = cmdREBOOT(CommType, TCPIPDestSerialNo, TCPIPMySerialNo)
                If Mid(strResponse, 1, 8) = "REBOOTOK" Then
                    retValue = True
                Else
                    ' This early return must clear Busy itself because it skips the release after
                    ' the If block.
                    Busy = False
                    Return retValue
                End If
            End If
            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError Then
                MsgBox(ex.Message, MsgBoxStyle.OkOnly)
            End If
        End Try
        Return retValue
    End Function

#Region "Stringhe Standard"


#Region "Usate nella def delle matrici"
    ''' <summary>
    ''' Each setting is an eight-digit hexadecimal address string paired with a byte length; H, M
    ''' and L names split one value over consecutive addresses whose count equals that length, for
    ''' example NumLetture at 0x00 to 0x02 with length 3.
    ''' </summary>
    Dim cnstNumLettureH As String = "00000000"
    Dim cnstNumLettureM As String = "00000001"
    Dim cnstNumLettureL As String = "00000002"
    Dim cnstLenghtNumLetture As Integer = 3
    Dim cnstMaxNumLetture As String = "00000003"
    Dim cnstLenghtMaxNumLetture As Integer = 1

    Dim cnstNxtBkUpH As String = "00000004"
    Dim cnstNxtBkUpM As String = "00000005"
    Dim cnstNxtBkUpL As String = "00000006"
    Dim cnstLenghtNxtBkUp As Integer = 3

    ''' <summary>
    ''' Two-byte value at 0x07 and 0x08, as cnstLenghtNumBkUp states.
    ''' </summary>
    Dim cnstNumBkUpH As String = "00000007"
    Dim cnstNumBkUpL As String = "00000008"
    Dim cnstLenghtNumBkUp As Integer = 2

    Dim cnstInitPointer As String = "00000009"
    Dim cnstLenghtInitPointer As Integer = 1

    ''' <summary>
    ''' The three Matr addresses run downward: index 2 at 0x0A, 1 at 0x0B and 0 at 0x0C.
    ''' </summary>
    Dim cnstMatr_2 As String = "0000000A"
    Dim cnstMatr_1 As String = "0000000B"
    Dim cnstMatr_0 As String = "0000000C"
    Dim cnstLenghtMatr As Integer = 2

    Dim cnstWTType As String = "0000000D"
    Dim cnstLenghtWTType As Integer = 1

    Dim cnstFlags_DM_IM As String = "0000000E"
    Dim cnstLenghtFlags_DM_IM As Integer = 1

    Dim cnstFlags_GPRS_SMS As String = "0000000F"
    Dim cnstLenghtFlags_GPRS_SMS As Integer = 1

    ''' <summary>
    ''' Period and sync time have addresses but only the period has a length constant here.
    ''' </summary>
    Dim cnstGPRSPeriod As String = "00000011"
    Dim cnstLenghtGPRSPeriod As Integer = 1
    Dim cnstGPRSSyncTimeHH As String = "00000012"
    Dim cnstGPRSSyncTimeNN As String = "00000013"
    Dim cnstGPRSNumLettH As String = "00000014"
    Dim cnstGPRSNumLettL As String = "00000015"

    Dim cnstGPRSVisibility As String = "00000016"
    Dim cnstLenghtGPRSVisibility As Integer = 1

    Dim cnstGPRSMonthDay As String = "00000017"
    Dim cnstLenghtGPRSMonthDay As Integer = 1

    Dim cnstGPS_GSM_ModuleON As String = "00000021"
    Dim cnstLenghtGPS_GSM_ModuleON As Integer = 1

    ''' <summary>
    ''' DST start and end settings take one address each, 0x22 to 0x2A, followed by the time zone at
    ''' 0x2B and the language at 0x2C.
    ''' </summary>
    Dim cnstHourDST_ON As String = "00000022"
    Dim cnstMinuteDST_ON As String = "00000023"
    Dim cnstWeekDayMonthDST_ON As String = "00000024"
    Dim cnstNumberOfWeekDST_ON As String = "00000025"
    Dim cnstDiffTimeDST_ON As String = "00000026"
    Dim cnstHourDST_OFF As String = "00000027"
    Dim cnstMinuteDST_OFF As String = "00000028"
    Dim cnstWeekDayMonthDST_OFF As String = "00000029"
    Dim cnstNumberOfWeekDST_OFF As String = "0000002A"
    Dim cnstFuse As String = "0000002B"
    Dim cnstLanguage As String = "0000002C"

    Dim cnstTryNumber As String = "0000002D"
    Dim cnstLenghtTryNumber As Integer = 1

    Dim cnstReadType As String = "0000002E"
    Dim cnstDTFormatUsed As String = "0000002F"

    Dim cnstBut_1_2_PhoneNum As String = "00000030"
    Dim cnstLenghtBut_1_2_PhoneNum As Integer = 1


    ''' <summary>
    ''' Each of the following two-byte settings takes an H address and the next one as L, so the
    ''' pairs run without gaps from 0x31 to 0x46.
    ''' </summary>
    Dim cnstPreAlrmImmobilityH As String = "00000031"
    Dim cnstPreAlrmImmobilityL As String = "00000032"
    Dim cnstLenghtPreAlrmImmobility As Integer = 2

    Dim cnstPreAlrmDeadManH As String = "00000033"
    Dim cnstPreAlrmDeadManL As String = "00000034"
    Dim cnstLenghtPreAlrmDeadMan As Integer = 2

    Dim cnstIMSMSPhoneNumbersH As String = "00000035"
    Dim cnstIMSMSPhoneNumbersL As String = "00000036"
    Dim cnstLenghtIMSMSPhoneNumbers As Integer = 2

    Dim cnstIMVocalPhoneNumbersH As String = "00000037"
    Dim cnstIMVocalPhoneNumbersL As String = "00000038"
    Dim cnstLenghtIMVocalPhoneNumbers As Integer = 2

    Dim cnstDMSMSPhoneNumbersH As String = "00000039"
    Dim cnstDMSMSPhoneNumbersL As String = "0000003A"
    Dim cnstLenghtDMSMSPhoneNumbers As Integer = 2

    Dim cnstDMVocalPhoneNumbersH As String = "0000003B"
    Dim cnstDMVocalPhoneNumbersL As String = "0000003C"
    Dim cnstLenghtDMVocalPhoneNumbers As Integer = 2

    Dim cnstPASMSPhoneNumbersH As String = "0000003D"
    Dim cnstPASMSPhoneNumbersL As String = "0000003E"
    Dim cnstLenghtPASMSPhoneNumbers As Integer = 2

    Dim cnstPAVocalPhoneNumbersH As String = "0000003F"
    Dim cnstPAVocalPhoneNumbersL As String = "00000040"
    Dim cnstLenghtPAVocalPhoneNumbers As Integer = 2

    Dim cnstRDSMSPhoneNumbersH As String = "00000041"
    Dim cnstRDSMSPhoneNumbersL As String = "00000042"
    Dim cnstLenghtRDSMSPhoneNumbers As Integer = 2


    Dim cnstIMSoundDurationH As String = "00000043"
    Dim cnstIMSoundDurationL As String = "00000044"
    Dim cnstLenghtIMSoundDuration As Integer = 2

    Dim cnstDMSoundDurationH As String = "00000045"
    Dim cnstDMSoundDurationL As String = "00000046"
    Dim cnstLenghtDMSoundDuration As Integer = 2

    ''' <summary>
    ''' Four consecutive addresses 0x47 to 0x4A, matching cnstLenghtPwd of 4.
    ''' </summary>
    Dim cnstPwd_0 As String = "00000047"
    Dim cnstPwd_1 As String = "00000048"
    Dim cnstPwd_2 As String = "00000049"
    Dim cnstPwd_3 As String = "0000004A"
    Dim cnstLenghtPwd As Integer = 4

    'Nuova organizzazione EEPROM 2.0 (01/01/09) partendo da 0x540 come da requisiti Applicativi
    Dim cnstGPRSAPN As String = "0000054E"
    ''' <summary>
    ''' Each GPRS field starts where the previous one ends: 0x54E + 50 = 0x580 for the user, + 20 =
    ''' 0x594 for the password, + 20 = 0x5A8 for the port, + 4 = 0x5AC for the server IP.
    ''' </summary>
    Dim cnstLenghtGPRSAPN As Integer = 50

    Dim cnstGPRSUser As String = "00000580"
    Dim cnstLenghtGPRSUser As Integer = 20

    Dim cnstGPRSPwd As String = "00000594"
    Dim cnstLenghtGPRSPwd As Integer = 20


    Dim cnstGPRSPort As String = "000005A8"
    Dim cnstLenghtGPRSPort As Integer = 4

    Dim cnstGPRSServerIP As String = "000005AC"
    Dim cnstLenghtGPRSServerIP As Integer = 50


    Dim cnstGiustifiche As String = "0000071A"
    Dim cnstGiustifiche2 As String = "000007CE"
    Dim cnstNumGiustifiche As Integer = 30
    Dim cnstLenghtGiustifica As Integer = 12
    ''' <summary>
    ''' Total length of the block: 12 bytes × 30 entries = 360 bytes.
    ''' </summary>
    Dim cnstLenghtGiustifiche As Integer = cnstLenghtGiustifica * cnstNumGiustifiche

    Dim cnstBackUp_1 As String = "000008ED"
    ''' <summary>
    ''' Event records in this area are 11 bytes long, with at most 1650 of them.
    ''' </summary>
    Dim cnstLenghtBackUp As Integer = 11
    Dim cnstMaxBackUpEvNum As Integer = 1650

    Dim cnstBackUp_New1 As String = "00000B77"
    Dim cnstBackUp_NewLast As String = "00004FD2"
    ''' <summary>
    ''' Event records in this area are 5 bytes long, with at most 3500 of them, between
    ''' cnstBackUp_New1 and cnstBackUp_NewLast.
    ''' </summary>
    Dim cnstLenghtBackUpNew As Integer = 5
    Dim cnstMaxBackUpNewEvNum As Integer = 3500
#End Region

#End Region

#Region "NO PARAM - Comandi NO PARAM"


#End Region

End Class
