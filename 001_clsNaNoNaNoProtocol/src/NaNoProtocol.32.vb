' Reads and writes a device's GPRS point-to-point settings, its reserved tag and the index of a
' failed phone number, as private members of the NaNoProtocol partial class. Each routine first
' checks the shared Busy flag and returns its default result if another operation holds it;
' otherwise it claims Busy and clears it on every exit it takes afterwards, including the
' exception handler. When CommType is "TCPIP", the P2P routines frame commands with "C*SNG" and
' the destination address and send them with WriteSerial. They then wait on RxON while a ricevi
' thread fills RxMessage; other paths go through the cmdVER, cmdIGP, cmdIGPW, cmdNTG, cmdNTGW and
' cmdKF helpers. Firmware version text, taken from privDeviceFw or fetched with cmdVER, decides
' which fixed-width field layout is parsed and which write commands are issued. Failures come back
' as "ERROR", False or -1, and exception messages appear only when boolShowError is set.
Option Strict Off
Option Explicit On
Imports System
Imports System.Threading
Imports System.IO.Ports
Imports System.Data.SqlClient
Imports System.Math
Imports System.Security.Cryptography
Imports System.Windows.Forms

Partial Public Class NaNoProtocol
    Implements _NaNoProtocol




#Region "Get the GPRS parameters of a device in P2P mode"

    ''' <summary>questa funxione permette di leggere I parametri GRPS del device in P2P mode </summary>
    ''' <param name="DeviceDestination">indirizzo del device</param>
    ''' <param name="DeviceSource">indirizzo del supervisor</param>
    ''' <returns>"ERROR"=comando non riuscito
    ''' "stringa"= commando effettuato'  
    ''' </returns>
    Private Function privGetGPRS_P2PModeParameters(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String

        ' Running index into RxMessage, advanced past each fixed-width field as it is sliced out
        ' of the TCPIP reply.
        Dim myPointer As Integer
        Dim strFromVersion As Integer
        Dim intPointFromVersion As Integer
        Dim intPointToversion As Integer

        Dim intPointUsedByCmnd As String
        Dim intPointMaxlenUsrPwd As Integer

        Dim strCmndAns As String = ""
        Dim strIGPCData As String = ""
        Dim strGPRS_P2P_mode As String = ""
        Dim strDeviceFwVersion As String = ""
        Dim strParam As String = ""

        ' Extra width added to the port-sized fields of the firmware reply. It stays 0 unless the
        ' parsed firmware number is above 100, and then becomes 2.
        intPointUsedByCmnd = 0
        ' An empty result is what the caller sees when Busy blocked the call, or when an exception
        ' was caught before any other value was assigned.
        privGetGPRS_P2PModeParameters = ""

        Try
            ' Busy is shared by every command routine, so a second caller gets "" instead of
            ' interleaving its traffic with a request already in flight.
            If Busy = True Then Exit Try
            Busy = True
            If CommType = "TCPIP" Then
                TxMessage = ""
                If CommType = "TCPIP" Then
                    ' The frame is "C*SNG", the destination address, CharUsedForComm, the read
                    ' request "<IGPD" and the terminator "*!". RxON is raised before sending so
                    ' the wait loop below blocks until the receiver clears it.
                    TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<IGPD*!"
                    RxON = True
                Else
                    TxMessage = "*<IGPD*!"
                End If

                ' Only the TCPIP framing reaches this send. This path waits on the reply itself
                ' and does not use the cmd helpers.
                WriteSerial(CommType)

                If CommType = "TCPIP" Then
                    ' ricevi runs on its own thread with "*!" plus CRLF as its argument. The loop
                    ' keeps the UI responsive with DoEvents and checks RxON every 200 ms until it
                    ' is cleared elsewhere.
                    Dim myThread1 As New System.Threading.Thread(AddressOf ricevi)
                    myThread1.Start("*!" & vbCrLf)
                    Do While RxON = True
                        Application.DoEvents()
                        Thread.Sleep(200)
                    Loop
                End If
                ' i byte ricevuti saranno visibili attraverso la variabile RxMessage
                If RxMessage <> "" Then
                    ' Fields follow "IGP:" at fixed widths 50, 20, 20, 50, 6, 50 and 6. For
                    ' example, with "IGP:" at index 10, the fields start at 14, 64, 84, 104, 154,
                    ' 160 and 210. A reply too short for these slices makes Substring throw; the
                    ' Catch then leaves the result at "".
                    myPointer = RxMessage.IndexOf("IGP:")
                    If myPointer >= 0 Then

                        ' Double quotes are stripped because the setter pads every field with
                        ' Chr(34).
                        strIGPCData = RxMessage.Substring(myPointer + 4, 50).Replace(Chr(34), "")
                        myPointer = myPointer + 54
                        strIGPCData = strIGPCData & "," & RxMessage.Substring(myPointer, 20).Replace(Chr(34), "")
                        myPointer = myPointer + 20
                        strIGPCData = strIGPCData & "," & RxMessage.Substring(myPointer, 20).Replace(Chr(34), "")
                        myPointer = myPointer + 20
                        strIGPCData = strIGPCData & "," & RxMessage.Substring(myPointer, 50).Replace(Chr(34), "")
                        myPointer = myPointer + 50
                        strIGPCData = strIGPCData & "," & RxMessage.Substring(myPointer, 6).Replace(Chr(34), "")
                        myPointer = myPointer + 6
                        strIGPCData = strIGPCData & "," & RxMessage.Substring(myPointer, 50).Replace(Chr(34), "")
                        myPointer = myPointer + 50
                        strIGPCData = strIGPCData & "," & RxMessage.Substring(myPointer, 6).Replace(Chr(34), "")

                        ' The result is the seven trimmed fields joined by commas, in reply order.
                        privGetGPRS_P2PModeParameters = strIGPCData
                    Else
                        privGetGPRS_P2PModeParameters = "ERROR"
                    End If
                Else
                    privGetGPRS_P2PModeParameters = "ERROR"
                End If

            Else

                'Leggo la versione della FW presente nel device (mi serve per capire cosa leggere )
                '---------------------------------------------------------------------------------
                If privDeviceFw = "" Then
                    ' A cached privDeviceFw gets " ->" appended, so the parsing below finds the
                    ' same end marker it looks for in the cmdVER text.
                    strParam = cmdVER(CommType, True, "", "")
                Else
                    strParam = privDeviceFw & " ->"
                End If

                If strParam <> "" Then
                    ' estraggo la data di tale firmware
                    intPointFromVersion = InStr(strParam, ".")
                    If intPointFromVersion > 0 Then
                        intPointToversion = InStr(intPointFromVersion + 1, strParam, ".")
                        If intPointToversion > 0 Then
                            strFromVersion = InStr(intPointToversion + 1, strParam, " ->")
                            strParam = Mid(strParam, intPointToversion + 1, strFromVersion - intPointToversion - 1)
                            '20130207
                            strParam = Replace(strParam, ".", "")
                            If CInt(strParam) > 100 Then
                                intPointUsedByCmnd = 2
                            End If
                        Else
                            ' Without a second dot no version number can be isolated, so the read
                            ' is abandoned with "ERROR" and Busy is released here, because Exit
                            ' Try skips the release at the end.
                            privGetGPRS_P2PModeParameters = "ERROR"
                            Busy = False
                            Exit Try
                        End If

                    End If
                Else
                    privGetGPRS_P2PModeParameters = "ERROR"
                    Busy = False
                    Exit Try
                End If



                ' The 7-character prefix check assumes CharUsedForComm is a single character. The
                ' field payload starts at character 8.
                strCmndAns = cmdIGP("D", CommType, "", "")
                If Mid(strCmndAns, 1, 7) = CharUsedForComm & "<IGPD," Then
                    strGPRS_P2P_mode = Mid(strCmndAns, 8)

                    Dim strAPNNAME As String
                    Dim strAPNUSER As String
                    Dim strAPNPWD As String
                    Dim strServerIPAddress As String
                    Dim strUsedByCmnd As String
                    Dim strPort As String
                    Dim strServerIPAddressBack As String
                    Dim strUsedByCmndBack As String
                    Dim strPortBack As String

                    ' Reading the payload needs strParam to convert to an integer. The numbers
                    ' below write N for MaxLenGPRSNames, U for MaxLenGPRSUsrPwds, P for
                    ' MaxLenGPRSPort and e for intPointUsedByCmnd. In this newer layout, fields
                    ' start at 1 (width N), N+1 (U), N+U+1 (U), N+2U+1 (N), 2N+2U+1 (P+e),
                    ' 2N+2U+P+e+1 (N) and 3N+2U+P+e+1 (P+e). Each is stripped of double quotes,
                    ' and all seven are returned comma-joined in that order.
                    If CInt(strParam) >= CnstIntFwNewVersion Then
                        'new version
                        '--------------------
                        strAPNNAME = Mid(strGPRS_P2P_mode, 1, MaxLenGPRSNames)
                        strAPNUSER = Mid(strGPRS_P2P_mode, MaxLenGPRSNames + 1, MaxLenGPRSUsrPwds)
                        strAPNPWD = Mid(strGPRS_P2P_mode, MaxLenGPRSNames + MaxLenGPRSUsrPwds + 1, MaxLenGPRSUsrPwds)
                        strUsedByCmnd = Mid(strGPRS_P2P_mode, MaxLenGPRSNames + 2 * MaxLenGPRSUsrPwds + 1, MaxLenGPRSNames)
                        strServerIPAddressBack = Mid(strGPRS_P2P_mode, (MaxLenGPRSNames + 2 * MaxLenGPRSUsrPwds + MaxLenGPRSNames + 1), (MaxLenGPRSPort + intPointUsedByCmnd))
                        strServerIPAddress = Mid(strGPRS_P2P_mode, 2 * MaxLenGPRSNames + 2 * MaxLenGPRSUsrPwds + MaxLenGPRSPort + intPointUsedByCmnd + 1, MaxLenGPRSNames)
                        strPort = Mid(strGPRS_P2P_mode, 3 * MaxLenGPRSNames + 2 * MaxLenGPRSUsrPwds + MaxLenGPRSPort + intPointUsedByCmnd + 1, MaxLenGPRSPort + intPointUsedByCmnd)
                        strUsedByCmnd = Replace(strUsedByCmnd, Chr(34), "")
                        strServerIPAddressBack = Replace(strServerIPAddressBack, Chr(34), "")
                        strServerIPAddress = Replace(strServerIPAddress, Chr(34), "")
                        strPort = Replace(strPort, Chr(34), "")

                        strAPNNAME = Replace(strAPNNAME, Chr(34), "")
                        strAPNUSER = Replace(strAPNUSER, Chr(34), "")
                        strAPNPWD = Replace(strAPNPWD, Chr(34), "")
                        privGetGPRS_P2PModeParameters = strAPNNAME & "," & strAPNUSER & "," & strAPNPWD & "," & strUsedByCmnd & "," & strServerIPAddressBack & "," & strServerIPAddress & "," & strPort
                    Else

                        'old version
                        '--------------------
                        strAPNNAME = Mid(strGPRS_P2P_mode, 1, MaxLenGPRSNames)
                        ' The older layout shares the first three fields (name, user, password) at
                        ' 1, N+1 and N+U+1. It returns only five values: those three, then the
                        ' U-wide field at 2N+4U+P+e+1 and the (P+e)-wide field at 2N+5U+P+e+1.
                        strAPNUSER = Mid(strGPRS_P2P_mode, MaxLenGPRSNames + 1, MaxLenGPRSUsrPwds)
                        strAPNPWD = Mid(strGPRS_P2P_mode, MaxLenGPRSNames + MaxLenGPRSUsrPwds + 1, MaxLenGPRSUsrPwds)
                        strServerIPAddress = Mid(strGPRS_P2P_mode, MaxLenGPRSNames + 2 * MaxLenGPRSUsrPwds + 1, MaxLenGPRSPort + intPointUsedByCmnd)
                        strPort = Mid(strGPRS_P2P_mode, MaxLenGPRSNames + 2 * MaxLenGPRSUsrPwds + MaxLenGPRSPort + intPointUsedByCmnd + 1, MaxLenGPRSNames)

                        strUsedByCmnd = Mid(strGPRS_P2P_mode, 2 * MaxLenGPRSNames + 2 * MaxLenGPRSUsrPwds + MaxLenGPRSPort + intPointUsedByCmnd + 1, MaxLenGPRSUsrPwds)
                        strServerIPAddressBack = Mid(strGPRS_P2P_mode, 2 * MaxLenGPRSNames + 3 * MaxLenGPRSUsrPwds + MaxLenGPRSPort + intPointUsedByCmnd + 1, MaxLenGPRSUsrPwds)
                        strUsedByCmndBack = Mid(strGPRS_P2P_mode, 2 * MaxLenGPRSNames + 4 * MaxLenGPRSUsrPwds + MaxLenGPRSPort + intPointUsedByCmnd + 1, MaxLenGPRSUsrPwds)

                        strPortBack = Mid(strGPRS_P2P_mode, 2 * MaxLenGPRSNames + 5 * MaxLenGPRSUsrPwds + MaxLenGPRSPort + intPointUsedByCmnd + 1, MaxLenGPRSPort + intPointUsedByCmnd)

                        ' In this layout the padding removed is character 255 rather than the
                        ' double quote.
                        strAPNNAME = Replace(strAPNNAME, Chr(255), "")
                        strAPNUSER = Replace(strAPNUSER, Chr(255), "")
                        strAPNPWD = Replace(strAPNPWD, Chr(255), "")
                        strUsedByCmndBack = Replace(strUsedByCmndBack, Chr(255), "")
                        strPortBack = Replace(strPortBack, Chr(255), "")

                        privGetGPRS_P2PModeParameters = strAPNNAME & "," & strAPNUSER & "," & strAPNPWD & "," & strUsedByCmndBack & "," & strPortBack
                    End If
                Else
                    ' Any reply without the expected "<IGPD," prefix is reported as "ERROR",
                    ' whatever the firmware version.
                    privGetGPRS_P2PModeParameters = "ERROR"
                End If
            End If

            Busy = False

        Catch ex As Exception
            ' Releasing Busy here keeps one failed exchange from locking out every later command.
            Busy = False
            If boolShowError = True Then
                MsgBox(ex.Message)
            End If
        End Try
    End Function

#End Region
#Region "Set Parameters in P2P mode "

    ''' <summary>questa funzione imposta I parametri GPRS del device in P2P Mode</summary>
    ''' <param name="strAPNName">APN Name</param>
    ''' <param name="strAPNUser">Puser</param>
    ''' <param name="strAPNPwd">Pwd</param>
    ''' <param name="strServerP2PIPAddress">Ip Address of device P2P</param>
    ''' <param name="strServerP2PPort">Port of device P2P</param>
    ''' <param name="strServerP2PIPAddressBackup">Ip Address Backup di device P2P</param>
    ''' <param name="strServerP2PPortBackup">Port Backup  di device P2P</param>
    ''' <param name="DeviceDestination">Indirizzo del device</param>
    ''' <param name="DeviceSource">Indirizzo del supervisor</param>
    ''' <param name="boolForSMS"> =TRUE il device deve ricevere il comando via SMS
    ''' =FALSe il device NON deve ricevere il comando via SMS</param>
    ''' <returns>La variabile passra da false a true se comando riuscito</returns>
      ''' <remarks>
    ''' Uses:
    ''' <para>Devo handlare 3 comandi diversi</para>
    ''' <para>CmndIGPDA di settaggio dei parametri APNNames,user,pwd</para>
    ''' <para>CmndIGPDG di settaggio dei parametri IPOrName Server,port</para>
    ''' <para>CmndIGPDB di settaggio dei parametri IPOrName Server,port as BackUp</para>
    ''' <para>Chek Solo la FwVersion, IGPDB presente dalla version 112</para>
    ''' <para>La FW accetta anche comandi molteplici, comado singolo , comando singolo per sms</para>
    '''<para>Chek3Pharese Change History Here</para>
    ''' <para>							[Version]												[Date]						[Comment]</para>
    ''' <para>							1.1.0.0													01/03/2013				Compatibilità con FW 1.1.0.0, uso di stringhe di lungheza fissa al max con spazi</para>
    ''' </remarks>
    Private Function privSetGPRS_P2PModeParameters(ByVal strAPNName As String, ByVal strAPNUser As String, ByVal strAPNPwd As String, ByVal strServerP2PIPAddress As String, ByVal strServerP2PPort As String, Optional ByVal strServerP2PIPAddressBackup As String = "", Optional ByVal strServerP2PPortBackup As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "", Optional ByVal boolForSMS As Boolean = False) As Boolean
        Dim strCmndAns As String = ""
        ' False is also the result when Busy blocks the call, or when an exception occurs before
        ' the first section succeeds.
        privSetGPRS_P2PModeParameters = False


        Try
            If Busy = True Then Exit Try
            Busy = True

            ' The TCPIP path sends up to three sections in turn: APN credentials, server address
            ' and backup address. Each is skipped when its key input is empty. A failed reply
            ' stops the sequence, so later sections are not sent.
            If CommType = "TCPIP" Then
                ' The double quote is the padding character, matching what the reader strips.
                ' PadRight never shortens, so an input longer than its width pushes every later
                ' field out of position.
                Dim c As Char = Chr(34)
                Dim tmpPad As String
                ' Empty seed used to generate runs of padding of a given length.
                tmpPad = ""
                If strAPNName <> "" Then
                    ' APN name, user and password are padded to 50, 20 and 20, then six pad
                    ' characters follow. That makes a 96-character payload, the same length as the
                    ' address sections below. For example, "web" becomes "web" followed by 47
                    ' quotes.
                    strAPNName = strAPNName.PadRight(50, c)
                    strAPNUser = strAPNUser.PadRight(20, c)
                    strAPNPwd = strAPNPwd.PadRight(20, c)
                    TxMessage = ""
                    If CommType = "TCPIP" Then
                        If boolForSMS = True Then
                            ' In SMS mode the command is only queued: matrCmdSMS grows by one and
                            ' keeps its contents. It must already be dimensioned, because UBound
                            ' on an uninitialized array throws and the Catch then returns False.
                            ReDim Preserve matrCmdSMS(UBound(matrCmdSMS) + 1)
                            matrCmdSMS(UBound(matrCmdSMS)) = CharUsedForComm & ">IGPDA" & strAPNName & strAPNUser & strAPNPwd & tmpPad.PadRight(6, c)
                        Else
                            ' Direct mode frames the same payload with "C*SNG", the destination
                            ' and the "*!" terminator.
                            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">IGPDA" & strAPNName & strAPNUser & strAPNPwd & tmpPad.PadRight(6, c) & "*!"
                        End If
                    Else
                        TxMessage = CharUsedForComm & ">IGPCA" & strAPNName & strAPNUser & strAPNPwd & tmpPad.PadRight(6, c)
                    End If

                    If boolForSMS = True Then
                        'Se voglio mandare il comando ad un device via SMS salverò CharUsedForComm & ">IGPDA" & strAPNName del P2P nell'array matrCmdSMS
                        '(Una volta terminati tutti i comandi verranno concatenati e inviati)
                        Application.DoEvents()
                        ' A queued section counts as success without any round trip to the device.
                        privSetGPRS_P2PModeParameters = True

                    Else
                        ' RxON must be raised before WriteSerial, so the receive loop cannot see
                        ' it already cleared.
                        RxON = True
                        WriteSerial(CommType)

                        If CommType = "TCPIP" Then
                            Dim myThread1 As New System.Threading.Thread(AddressOf ricevi)
                            myThread1.Start("*!" & vbCrLf)
                            Do While RxON = True 'Rimango in attesa la prima volta
                                Application.DoEvents()
                                Thread.Sleep(200)
                            Loop
                        End If

                        ' Only a reply containing "IGP:>*!" counts as acceptance. On failure
                        ' RxMessage is emptied and Busy released before leaving.
                        If RxMessage.Contains("IGP:>*!") Then
                            privSetGPRS_P2PModeParameters = True
                        Else
                            privSetGPRS_P2PModeParameters = False
                            RxMessage = ""
                            Busy = False
                            privSetGPRS_P2PModeParameters = privSetGPRS_P2PModeParameters
                            Exit Try
                        End If
                    End If
                End If

                ' The address section is framed the same way as the credentials section. A 50-wide
                ' address, two 20-wide pad blocks and a 6-wide port again give 96 characters.
                If strServerP2PIPAddress <> "" Then
                    strServerP2PIPAddress = strServerP2PIPAddress.PadRight(50, c)
                    strServerP2PPort = strServerP2PPort.PadRight(6, c)
                    ' RxMessage is emptied before sending, so the earlier section's acceptance
                    ' text cannot satisfy the check below.
                    RxMessage = ""
                    TxMessage = ""
                    If CommType = "TCPIP" Then
                        If boolForSMS = True Then
                            ReDim Preserve matrCmdSMS(UBound(matrCmdSMS) + 1)
                            matrCmdSMS(UBound(matrCmdSMS)) = CharUsedForComm & ">IGPDG" & strServerP2PIPAddress & tmpPad.PadRight(20, c) & tmpPad.PadRight(20, c) & strServerP2PPort
                        Else
                            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">IGPDG" & strServerP2PIPAddress & tmpPad.PadRight(20, c) & tmpPad.PadRight(20, c) & strServerP2PPort & "*!"
                        End If
                    Else
                        TxMessage = CharUsedForComm & ">IGPCG" & strServerP2PIPAddress & tmpPad.PadRight(20, c) & tmpPad.PadRight(20, c) & strServerP2PPort
                    End If
                    If boolForSMS = True Then
                        'Se voglio mandare il comando ad un device via SMS salverò CharUsedForComm & ">IGPDG" & strServerP2PIPAddress del P2P nell'array matrCmdSMS
                        '(Una volta terminati tutti i comandi verranno concatenati e inviati)
                        Application.DoEvents()
                        privSetGPRS_P2PModeParameters = True

                    Else
                        RxON = True
                        WriteSerial(CommType)

                        If CommType = "TCPIP" Then
                            Dim myThread1 As New System.Threading.Thread(AddressOf ricevi)
                            myThread1.Start("*!" & vbCrLf)
                            Do While RxON = True 'Rimango in attesa la prima volta
                                Application.DoEvents()
                                Thread.Sleep(200)
                            Loop
                        End If

                        If RxMessage.Contains("IGP:>*!") Then
                            privSetGPRS_P2PModeParameters = True
                        Else
                            privSetGPRS_P2PModeParameters = False
                            RxMessage = ""
                            Busy = False
                            privSetGPRS_P2PModeParameters = privSetGPRS_P2PModeParameters
                            Exit Try
                        End If
                    End If
                End If

                ' The backup pair reuses the primary address variables and goes out as IGPDB. If
                ' the backup port is empty, the port slot becomes six pad characters.
                If strServerP2PIPAddressBackup <> "" Then
                    'set IP addrs
                    '-------------------
                    strServerP2PIPAddress = strServerP2PIPAddressBackup.PadRight(50, c)
                    strServerP2PPort = strServerP2PPortBackup.PadRight(6, c)
                    RxMessage = ""
                    TxMessage = ""
                    If CommType = "TCPIP" Then
                        If boolForSMS = True Then
                            ReDim Preserve matrCmdSMS(UBound(matrCmdSMS) + 1)
                            matrCmdSMS(UBound(matrCmdSMS)) = CharUsedForComm & ">IGPDB" & strServerP2PIPAddress & tmpPad.PadRight(20, c) & tmpPad.PadRight(20, c) & strServerP2PPort
                        Else
                            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">IGPDB" & strServerP2PIPAddress & tmpPad.PadRight(20, c) & tmpPad.PadRight(20, c) & strServerP2PPort & "*!"
                        End If
                    Else
                        TxMessage = CharUsedForComm & ">IGPDB" & strServerP2PIPAddress & tmpPad.PadRight(20, c) & tmpPad.PadRight(20, c) & strServerP2PPort
                    End If
                    If boolForSMS = True Then
                        'Se voglio mandare il comando ad un device via SMS salverò CharUsedForComm & ">IGPDB" & strServerP2PIPAddress del P2P nell'array matrCmdSMS
                        '(Una volta terminati tutti i comandi verranno concatenati e inviati)
                        Application.DoEvents()
                        privSetGPRS_P2PModeParameters = True

                    Else
                        RxON = True
                        WriteSerial(CommType)

                        If CommType = "TCPIP" Then
                            Dim myThread1 As New System.Threading.Thread(AddressOf ricevi)
                            myThread1.Start("*!" & vbCrLf)
                            Do While RxON = True 'Rimango in attesa la prima volta
                                Application.DoEvents()
                                Thread.Sleep(200)
                            Loop
                        End If

                        If RxMessage.Contains("IGP:>*!") Then
                            privSetGPRS_P2PModeParameters = True
                        Else
                            privSetGPRS_P2PModeParameters = False
                            RxMessage = ""
                            Busy = False
                            privSetGPRS_P2PModeParameters = privSetGPRS_P2PModeParameters
                            Exit Try
                        End If
                    End If
                End If
                ' Reaching here, the result is True if at least one section was sent and accepted,
                ' or queued. It is False if all three key inputs were empty.
                RxMessage = ""
                Busy = False
                privSetGPRS_P2PModeParameters = privSetGPRS_P2PModeParameters
                Exit Try
            End If


            '20090409
            'set APN values

            Dim tmpCmnd As String
            Dim strParam As String = ""
            Dim intPointFirstDot As Integer
            Dim intPointSecDot As Integer
            Dim intPointEndVers As Integer

            tmpCmnd = 0
            'Leggo la versione della FW presente nel device (mi serve per capire che comando usare )
            '---------------------------------------------------------------------------------

            If privDeviceFw = "" Then
                strParam = cmdVER(CommType, True, "", "")
            Else
                strParam = privDeviceFw & " ->"
            End If

            If strParam <> "" Then
                ' estraggo la data di tale firmware
                intPointFirstDot = InStr(strParam, ".")
                If intPointFirstDot > 0 Then
                    intPointSecDot = InStr(intPointFirstDot + 1, strParam, ".")
                    If intPointSecDot > 0 Then
                        intPointEndVers = InStr(intPointSecDot + 1, strParam, " ->")
                        strParam = Mid(strParam, intPointSecDot + 1, intPointEndVers - intPointSecDot - 1)
                        '20130207
                        strParam = Replace(strParam, ".", "")
                    Else
                        privSetGPRS_P2PModeParameters = False
                        Busy = False
                        Exit Try
                    End If
                End If
            Else
                privSetGPRS_P2PModeParameters = False
                Busy = False
                Exit Try
            End If

            ' The order is fixed. First the server address and port are written (D, G), then the
            ' APN credentials (C, A). Only when the firmware number is at least
            ' CnstIntFwNewVersion is the backup address written (D, B). Each reply must start with
            ' "IGPWOK"; the first mismatch ends the sequence with False.
            strCmndAns = cmdIGPW("D", "G", "", "", strServerP2PIPAddress, strServerP2PPort, CommType, False, "", "")
            If Mid(strCmndAns, 1, 6) = "IGPWOK" Then
                strCmndAns = cmdIGPW("C", "A", strAPNName, strAPNUser, strAPNPwd, "", CommType, True, "", "")
                If Mid(strCmndAns, 1, 6) = "IGPWOK" Then
                    '20090409
                    'if new version Then set server ip addr Backup
                    '----------------------------------------------------
                    If CInt(strParam) >= CnstIntFwNewVersion Then
                        strCmndAns = cmdIGPW("D", "B", "", "", strServerP2PIPAddressBackup, strServerP2PPortBackup, CommType, False, "", "")
                        If Mid(strCmndAns, 1, 6) = "IGPWOK" Then
                            privSetGPRS_P2PModeParameters = True
                        End If
                    Else
                        ' Firmware below CnstIntFwNewVersion gets no backup write, so success
                        ' rests on the first two replies alone.
                        privSetGPRS_P2PModeParameters = True
                    End If
                End If
            End If

            ' Release after the sequence, whether or not every step was accepted.
            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError = True Then
                MsgBox(ex.Message)
            End If
        End Try
    End Function

#End Region
#Region "Get Reserved Tag of GPRS"

    ''' <summary> questa funzione permette di leggere il reserved tag del device GPRS </summary>
    ''' <param name="DeviceDestination">indirizzo del device</param>
    ''' <param name="DeviceSource">indirizzo del supervisor</param>
    ''' <returns>"stringa"= commando effettuato correttamente
    ''' "ERROR"=comando non riuscito
    ''' </returns>
    ''' <remarks> Chek History
    ''' 							[Version]	[Date]		[Comment]
    '''                             3.1.0.0		20030526	de-XML
    '''   12/12/2011    vers. 3.1.0.6       CHEK added capability for specific modulated network
    ''' </remarks>
    Private Function privGetGPRSReservedTag(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        Dim strCmndAns As String = ""
        Dim strReservedTag As String
        ' "" means the call was blocked by Busy or failed with an exception, and "ERROR" means the
        ' device reply was not recognised.
        privGetGPRSReservedTag = ""

        Try
            If Busy = True Then Exit Try
            Busy = True

            If CommType = "TCPIP" Then
                ' Only the TCPIP branch passes the destination and source addresses to cmdNTG; the
                ' other branch sends empty addresses.
                strCmndAns = cmdNTG(CommType, DeviceDestination, DeviceSource)
                ' A valid reply starts with "NTG,", and the tag is everything after it. For
                ' example, "NTG,ABC" yields "ABC".
                If Mid(strCmndAns, 1, 4) = "NTG," Then
                    strReservedTag = Mid(strCmndAns, 5)
                    privGetGPRSReservedTag = strReservedTag
                Else
                    privGetGPRSReservedTag = "ERROR"
                End If

            Else
                strCmndAns = cmdNTG(CommType, "", "")
                If Mid(strCmndAns, 1, 4) = "NTG," Then
                    strReservedTag = Mid(strCmndAns, 5)
                    privGetGPRSReservedTag = strReservedTag
                Else
                    privGetGPRSReservedTag = "ERROR"
                End If
            End If

            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError = True Then
                MsgBox(ex.Message)
            End If
        End Try
    End Function

#End Region
#Region "Set Reserved Tag of GPRS"

    ''' <summary>questa funzione permette di settare il reserved tag del device GPRS</summary>
    ''' <param name="strReservedTag">"reserved tag"</param>
    ''' <param name="DeviceDestination">Indirizzo del device</param>
    ''' <param name="DeviceSource">Indirizzo del supervisor</param>
    ''' <returns>true se il comando viene eseguito correttamente, false se il comando fallisce</returns>
    ''' <remarks> Chek History
    ''' 							[Version]	[Date]		[Comment]
    '''                             3.1.0.0		20030526	de-XML
    '''   12/12/2011    vers. 3.1.0.6       CHEK added capability for specific modulated network
    ''' </remarks>
    Private Function privSetGPRSReservedTag(ByVal strReservedTag As String, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean
        Dim strCmndAns As String = ""
        Dim strReservedTagReq As String
        privSetGPRSReservedTag = False
        Try
            If Busy = True Then Exit Try
            Busy = True

            If CommType = "TCPIP" Then
                strReservedTagReq = ""
                ' The tag is left-padded with ten "F" characters, and the rightmost TAGSIZE
                ' characters are kept. For example, with a TAGSIZE of 8, "1234" becomes
                ' "FFFF1234". A longer tag loses its leftmost characters. A tag shorter than
                ' TAGSIZE minus 10 still comes out shorter than TAGSIZE.
                strReservedTagReq = Right(("FFFFFFFFFF" & strReservedTag), TAGSIZE)
                strCmndAns = cmdNTGW(strReservedTagReq, CommType, DeviceDestination, DeviceSource)
                ' The write counts only when the reply starts with "NTGWOK"; any other reply
                ' leaves the result False.
                If Mid(strCmndAns, 1, 6) = "NTGWOK" Then
                    privSetGPRSReservedTag = True
                End If

            Else
                strReservedTagReq = ""
                strReservedTagReq = Right(("FFFFFFFFFF" & strReservedTag), TAGSIZE)
                strCmndAns = cmdNTGW(strReservedTagReq, CommType, "", "")
                If Mid(strCmndAns, 1, 6) = "NTGWOK" Then
                    privSetGPRSReservedTag = True
                End If
            End If

            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError = True Then
                MsgBox(ex.Message)
            End If
        End Try
    End Function

#End Region
#Region "Get the Failure PhoneN°"

    ''' <summary>
    ''' questa funzione permette di ottenere l'indice del numero di telefono non riuscito
    ''' </summary>
    ''' <param name="DeviceDestination">indirizzo della destinazione</param>
    ''' <returns>-1 se il comando fallisce, "numero" se il comando viene eseguito
    ''' " il numero si riferisce dell'indice del telefono che ha generato la falut dated</returns>
    Private Function privGetGPRSFailurePhoneNoID(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Integer
        Dim strCmndAns As String = ""
        Dim intFlt As Integer
        Dim strFlt As String

        ' 0 is returned both when Busy blocks the call and for a real index of 0, so callers
        ' cannot tell those apart.
        privGetGPRSFailurePhoneNoID = 0

        Try
            If Busy = True Then Exit Try
            Busy = True

            If CommType = "TCPIP" Then
                ' The reply must start with "KF,", and only the single character at position 4 is
                ' read. The index is therefore limited to 0 to 9. For example, "KF,3" yields 3.
                strCmndAns = cmdKF("SS", CommType, DeviceDestination, DeviceSource)
                ' affidabilità della comunicazione
                If Mid(strCmndAns, 1, 3) = "KF," Then

                    strFlt = Mid(strCmndAns, 4, 1)
                    ' Here a non-digit makes CInt throw; the Catch leaves the default 0 in place.
                    intFlt = CInt(strFlt)
                    privGetGPRSFailurePhoneNoID = intFlt
                Else
                    ' -1 marks a reply without the "KF," prefix.
                    privGetGPRSFailurePhoneNoID = -1
                End If

            Else
                strCmndAns = cmdKF("SS", CommType, "", "")
                ' affidabilità della comunicazione
                If Mid(strCmndAns, 1, 3) = "KF," Then

                    ' This branch maps a non-digit character to index 0 instead of throwing.
                    If IsNumeric(Mid(strCmndAns, 4, 1)) Then
                        strFlt = Mid(strCmndAns, 4, 1)
                    Else
                        strFlt = "0"
                    End If
                    intFlt = CInt(strFlt)
                    privGetGPRSFailurePhoneNoID = intFlt
                Else
                    privGetGPRSFailurePhoneNoID = -1
                End If
            End If


            Busy = False
        Catch ex As Exception
            ' As elsewhere, Busy is released so later commands are not blocked after a failure.
            Busy = False
            If boolShowError = True Then
                MsgBox(ex.Message)
            End If
        End Try
    End Function

#End Region

End Class
