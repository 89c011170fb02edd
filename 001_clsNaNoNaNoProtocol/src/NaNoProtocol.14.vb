' Builds device commands, sends them over a serial or TCP/IP link and interprets the replies: one
' writes name, user, password and port fields (IGP), two relay a PHN sub-command and rebuild it
' from the reply, and one reads a QNM text. The IGP and PHN methods first get the firmware
' version, from cached privDeviceFw or from cmdVER, and turn its third dotted part into a number.
' That number picks the field padding, the terminators and the end-of-reply marker. Every method
' fills the shared TxMessage, calls WriteSerial, then ReadSerial with an end marker, reads
' RxMessage and clears it. When CallingFormName is "TCPIP", frames are wrapped in a "C*SNG"
' envelope addressed to DeviceDestination, and a ricevi thread is started while the caller pumps
' UI events until RxON turns False.
Option Explicit On
Imports System.Threading
Partial Public Class NaNoProtocol
    Implements _NaNoProtocol

#Region "IGPW"
    ''' <summary>
    ''' Returns "IGPWOK" when the device acknowledges the IGP frame and "IGPWKO" on a bad version, a
    ''' bad port or a missing acknowledgement. When the version text is empty, ReadSerial fails or a
    ''' runtime error jumps to ecp, the result is left unset, so callers receive Nothing rather than
    ''' either code.
    ''' </summary>
    Private Function cmdIGPW(ByVal strIsCrypted As String, ByVal strDest As String, ByVal Name As String, ByVal User As String, ByVal Pwd As String, ByVal Port As String, Optional ByVal CallingFormName As String = "", Optional ByVal ShowMsgErr As Boolean = True, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        On Error GoTo ecp
        Dim I As Long
        Dim NoneVal As String = ""
        Dim Flag As Boolean = False
        Dim LenAddParam As String
        Dim i1, i2, i3 As Integer
        Dim DeviceVersion As String = ""
        Dim DeviceVersionToELab As String = ""
        ' LenAddParam holds "0" and only becomes 2 for firmware numbers above 100; it then both
        ' lifts the three-digit port limit and widens the port field by two characters.
        LenAddParam = 0

        If CallingFormName = "TCPIP" Then
            ' privDeviceFw gets " ->" appended so the cached value has the same shape as a cmdVER
            ' reply and goes through the same parser.
            If privDeviceFw = "" Then
                DeviceVersion = cmdVER(CallingFormName, True, DeviceDestination, DeviceSource)
            Else
                DeviceVersion = privDeviceFw & " ->"
            End If
            If DeviceVersion <> "" Then
                'Estrazione dal buffer del risultato
                i1 = InStr(DeviceVersion, ".")
                ' With no dot at all, DeviceVersion keeps its raw text, and the later CInt raises
                ' an error that ends the method at ecp.
                If i1 > 0 Then
                    i2 = InStr(i1 + 1, DeviceVersion, ".")
                    If i2 > 0 Then
                        i3 = InStr(i2 + 1, DeviceVersion, " ->")
                        DeviceVersion = Mid(DeviceVersion, i2 + 1, i3 - i2 - 1)
                        DeviceVersion = Replace(DeviceVersion, ".", "")
                        If CInt(DeviceVersion) > 100 Then
                            LenAddParam = 2
                        End If
                    Else
                        ' A single dot is not enough to locate the version part, so the command is
                        ' refused before anything is sent.
                        cmdIGPW = "IGPWKO"
                        Exit Function
                    End If
                End If

                'Controllo che Port sia = 0 (3 caratteri)
                i1 = InStr(Port, Chr(0))
                If i1 > 1 Then
                    Port = Mid(Port, 1, i1 - 1)
                ElseIf i1 = 1 Then
                    Port = "0"
                End If
                'Tolgo i doppi apici che fanno parte del campo porta restituito dal cmdGPR
                Port = Port.Replace(Chr(34), "")
                ' Quotes are removed first so a quoted numeric port still passes; any other
                ' non-numeric text silently becomes "0".
                If Not IsNumeric(Port) Then
                    Port = "0"
                End If
                ' With older firmware the port must fit three characters, so "1234" is refused
                ' here, while newer firmware (LenAddParam 2) accepts it.
                If LenAddParam = 0 And Len(Port) > 3 Then
                    If ShowMsgErr Then
                        If boolShowError Then
                            MsgBox("Invalid value! [0 - 999]", MsgBoxStyle.Critical)
                        End If
                    End If
                    cmdIGPW = "IGPWKO"
                    Exit Function
                End If

                ' A 500-character filler is built: double quotes for firmware at or above
                ' CnstIntFwNewVersion, Chr(255) below it. It only has to be longer than any field
                ' width.
                For I = 1 To 500
                    If CInt(DeviceVersion) >= CnstIntFwNewVersion Then
                        NoneVal = NoneVal & Chr(34)
                    Else
                        NoneVal = NoneVal & Chr(255)
                    End If
                Next

                ' Each field becomes value, terminator, then filler, cut to its fixed width, so
                ' the frame layout depends only on the MaxLen constants. Example: Name "abc" with
                ' width 8 on new firmware becomes abc followed by four quote characters. A value
                ' as long as the width loses its terminator.
                If CInt(DeviceVersion) >= CnstIntFwNewVersion Then
                    ' For destinations "G" and "B" on new firmware, the Name field carries the Pwd
                    ' value, and the User and Pwd fields are pure filler.
                    If strDest = "G" Or strDest = "B" Then
                        Name = Left(Pwd & Chr(34) & NoneVal, MaxLenGPRSNames)
                        User = Left(NoneVal, MaxLenGPRSUsrPwds)
                        Pwd = Left(NoneVal, MaxLenGPRSUsrPwds)
                        Port = Left(Port & Chr(34) & NoneVal, MaxLenGPRSPort + LenAddParam)
                    Else
                        Name = Left(Name & Chr(34) & NoneVal, MaxLenGPRSNames)
                        User = Left(User & Chr(34) & NoneVal, MaxLenGPRSUsrPwds)
                        Pwd = Left(Pwd & Chr(34) & NoneVal, MaxLenGPRSUsrPwds)
                        Port = Left(Port & Chr(34) & NoneVal, MaxLenGPRSPort + LenAddParam)
                    End If
                Else
                    Name = Left(Name & Chr(0) & NoneVal, MaxLenGPRSNames)
                    User = Left(User & Chr(0) & NoneVal, MaxLenGPRSUsrPwds)
                    Pwd = Left(Pwd & Chr(0) & NoneVal, MaxLenGPRSUsrPwds)
                    Port = Left(Port & Chr(0) & NoneVal, MaxLenGPRSPort + LenAddParam)
                End If
                ' With "C", each of the four padded fields goes through Cripto separately, after
                ' padding, so the fixed widths are applied to the plain text.
                If strIsCrypted = "C" Then
                    Name = Cripto("RenleRen", Name, CallingFormName, False, 0, 200, DeviceDestination, DeviceSource)
                    User = Cripto("RenleRen", User, CallingFormName, False, 0, 200, DeviceDestination, DeviceSource)
                    Pwd = Cripto("RenleRen", Pwd, CallingFormName, False, 0, 200, DeviceDestination, DeviceSource)
                    Port = Cripto("RenleRen", Port, CallingFormName, False, 0, 200, DeviceDestination, DeviceSource)
                End If

                TxMessage = ""
                cmdIGPW = ""
                ' The TCP/IP frame wraps the command in "C*SNG", the destination and a trailing
                ' "*!"; strIsCrypted and strDest travel as the two characters after ">IGP".
                TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">IGP" & _
                            strIsCrypted & strDest & Name & User & Pwd & Port & "*!"
                DeviceVersionToELab = "*!" & vbCrLf
                ' RxON must be True before writing, because the wait loop below runs only while it
                ' stays True and this method never clears it.
                RxON = True
                WriteSerial(CallingFormName)

                'Provo a lanciare un thread che legge dalla seriale il buffer di update.
                Dim threadin As Threading.Thread = New Threading.Thread(AddressOf ricevi)
                threadin.Start("*!" & vbCrLf)
                ' DoEvents keeps the UI responsive during the 200 ms polling; the loop has no
                ' timeout of its own.
                Do While RxON
                    Windows.Forms.Application.DoEvents()
                    System.Threading.Thread.Sleep(200)
                Loop

                ' A failed read exits with the result still unset, which the caller sees as
                ' neither OK nor KO.
                If Not ReadSerial(False, CallingFormName, 10, DeviceVersionToELab) Then
                    Exit Function
                End If

                Dim RX_Buffer As String = RxMessage
                Flag = False
                ' The acknowledgement must echo the same destination inside the envelope, so a
                ' reply from another device counts as KO.
                If InStr(RX_Buffer, "C*SNG" & DeviceDestination & "IGP:>*!") > 0 Then
                    cmdIGPW = "IGPWOK"
                Else
                    cmdIGPW = "IGPWKO"
                End If
                ' RxMessage is cleared so the next command does not parse this reply.
                RxMessage = ""
            End If
        Else
            ' Serial path: same version parsing, port checks and padding, but cmdVER and Cripto
            ' get empty destination and source, and nothing is wrapped.
            If privDeviceFw = "" Then
                DeviceVersion = cmdVER(CallingFormName, True, "", "")
            Else
                DeviceVersion = privDeviceFw & " ->"
            End If
            If DeviceVersion <> "" Then
                'Estrazione dal buffer del risultato
                i1 = InStr(DeviceVersion, ".")
                If i1 > 0 Then
                    i2 = InStr(i1 + 1, DeviceVersion, ".")
                    If i2 > 0 Then
                        i3 = InStr(i2 + 1, DeviceVersion, " ->")
                        DeviceVersion = Mid(DeviceVersion, i2 + 1, i3 - i2 - 1)
                        DeviceVersion = Replace(DeviceVersion, ".", "")
                        If CInt(DeviceVersion) > 100 Then
                            LenAddParam = 2
                        End If
                    Else
                        cmdIGPW = "IGPWKO"
                        Exit Function
                    End If
                End If

                'Controllo che Port sia = 0 (3 caratteri)
                i1 = InStr(Port, Chr(0))
                If i1 > 1 Then
                    Port = Mid(Port, 1, i1 - 1)
                ElseIf i1 = 1 Then
                    Port = "0"
                End If
                'Tolgo i doppi apici che fanno parte del campo porta restituito dal cmdGPR
                Port = Port.Replace(Chr(34), "")
                If Not IsNumeric(Port) Then
                    Port = "0"
                End If
                If LenAddParam = 0 And Len(Port) > 3 Then
                    If ShowMsgErr Then
                        If boolShowError Then
                            MsgBox("Invalid value! [0 - 999]", MsgBoxStyle.Critical)
                        End If
                    End If
                    cmdIGPW = "IGPWKO"
                    Exit Function
                End If

                For I = 1 To 500
                    If CInt(DeviceVersion) >= CnstIntFwNewVersion Then
                        NoneVal = NoneVal & Chr(34)
                    Else
                        NoneVal = NoneVal & Chr(255)
                    End If
                Next

                If CInt(DeviceVersion) >= CnstIntFwNewVersion Then
                    If strDest = "G" Or strDest = "B" Then
                        Name = Left(Pwd & Chr(34) & NoneVal, MaxLenGPRSNames)
                        User = Left(NoneVal, MaxLenGPRSUsrPwds)
                        Pwd = Left(NoneVal, MaxLenGPRSUsrPwds)
                        Port = Left(Port & Chr(34) & NoneVal, MaxLenGPRSPort + LenAddParam)
                    Else
                        Name = Left(Name & Chr(34) & NoneVal, MaxLenGPRSNames)
                        User = Left(User & Chr(34) & NoneVal, MaxLenGPRSUsrPwds)
                        Pwd = Left(Pwd & Chr(34) & NoneVal, MaxLenGPRSUsrPwds)
                        Port = Left(Port & Chr(34) & NoneVal, MaxLenGPRSPort + LenAddParam)
                    End If
                Else
                    Name = Left(Name & Chr(0) & NoneVal, MaxLenGPRSNames)
                    User = Left(User & Chr(0) & NoneVal, MaxLenGPRSUsrPwds)
                    Pwd = Left(Pwd & Chr(0) & NoneVal, MaxLenGPRSUsrPwds)
                    Port = Left(Port & Chr(0) & NoneVal, MaxLenGPRSPort + LenAddParam)
                End If
                If strIsCrypted = "C" Then
                    Name = Cripto("RenleRen", Name, CallingFormName, False, 0, 200, "", "")
                    User = Cripto("RenleRen", User, CallingFormName, False, 0, 200, "", "")
                    Pwd = Cripto("RenleRen", Pwd, CallingFormName, False, 0, 200, "", "")
                    Port = Cripto("RenleRen", Port, CallingFormName, False, 0, 200, "", "")
                End If

                TxMessage = ""
                cmdIGPW = ""
                ' The bare serial frame has no "C*SNG" header and no trailing "*!".
                TxMessage = CharUsedForComm & ">IGP" & strIsCrypted & strDest & Name & User & Pwd & Port
                DeviceVersionToELab = "*!" & vbCrLf
                WriteSerial(CallingFormName)

                If Not ReadSerial(False, CallingFormName, 10, DeviceVersionToELab) Then
                    Exit Function
                End If

                Dim RX_Buffer As String = RxMessage
                Flag = False
                ' On the serial link the acknowledgement must be followed by CR LF to count.
                If InStr(RX_Buffer, "IGP:>*!" & vbCrLf) > 0 Then
                    cmdIGPW = "IGPWOK"
                Else
                    cmdIGPW = "IGPWKO"
                End If
                RxMessage = ""
            End If
        End If
' On Error sends every runtime error here, for example CInt on unparsable version text, so errors
' never reach the caller.
ecp:
    End Function

#End Region
    
#Region "PHN - Command"
    ''' <summary>
    ''' Always asks cmdVER over CommType (no cache) and sends "=PHN-" plus strCommand over the plain
    ''' link. On success it returns the same command text with "," and the parameter taken from the
    ''' reply appended; it returns "" when no parameter is found.
    ''' </summary>
    Private Function cmdPHN_CmdOLD(ByVal strCommand As String, Optional ByVal CallingFormName As String = "", Optional ByVal NewTimeWait As Integer = 0, Optional ByVal NumChr13ToFind As Integer = 1) As String
        On Error GoTo ecp

        Dim I, i1, i2, i3 As Integer
        Dim RX_Buffer As String
        Dim PHNCommand As String
        Dim PHNParameter As String
        Dim deviceversion As String = ""
        Dim DeviceVersionToELab As String
        ' The default end marker "0" CR suits older firmware; new firmware replies end with "=*!"
        ' CR LF instead.
        DeviceVersionToELab = "0" & Chr(13)

        deviceversion = cmdVER(CommType, True, "", "")
        If deviceversion <> "" Then
            'Estrazione dal buffer del risultato
            i1 = InStr(deviceversion, ".")
            If i1 > 0 Then
                i2 = InStr(i1 + 1, deviceversion, ".")
                ' A version with one dot leaves the function before sending, with an unset result.
                If i2 <= 0 Then
                    Exit Function
                End If
                i3 = InStr(i2 + 1, deviceversion, " ->")
                deviceversion = Mid(deviceversion, i2 + 1, i3 - i2 - 1)
                deviceversion = Replace(deviceversion, ".", "")
                If CInt(deviceversion) >= CnstIntFwNewVersion Then
                    DeviceVersionToELab = "=*!" & vbCrLf
                Else
                    DeviceVersionToELab = "0" & Chr(13)
                End If
            End If

            TxMessage = ""
            cmdPHN_CmdOLD = ""

            TxMessage = CharUsedForComm & "=PHN-" & strCommand

            WriteSerial(CallingFormName)
            If Not ReadSerial(False, CallingFormName, NewTimeWait, DeviceVersionToELab) Then
                Exit Function
            End If
            RX_Buffer = RxMessage
            ' Reply starting "PHN:=*!": i1 lands two past the "*!" at position 6, so i1=8, and the
            ' parameter starts at i1+1. Example: "PHN:=*!;ABC0" CR gives i2=12, length 13, so
            ' Mid(9, 13-9-1) = "ABC".
            If Mid(RX_Buffer, 1, 7) = "PHN:=*!" Then
                i1 = InStr(RX_Buffer, "*!") + 2
                i2 = InStr(i1 + 1, RX_Buffer, "0" & Chr(13))
                If i2 > 0 Then
                    ' With NumChr13ToFind above 1, later "0" CR markers are searched, up to that
                    ' many in total; i3 keeps the last one found, so the parameter spans several
                    ' lines. A missing marker stops the search early.
                    If NumChr13ToFind > 1 Then
                        i3 = i2
                        For I = 2 To NumChr13ToFind
                            i2 = InStr(i2 + 1, RX_Buffer, "0" & Chr(13))
                            If i2 > 0 Then
                                i3 = i2
                            Else
                                Exit For
                            End If
                        Next I
                        ' The length expression reduces to i3-i1-1, so the text ends just before
                        ' the last marker found.
                        PHNParameter = Mid(RX_Buffer, i1 + 1, Len(RX_Buffer) - (i1 + 1) - (Len(RX_Buffer) - i3))
                        PHNCommand = CharUsedForComm & "=PHN-" & strCommand & "," & PHNParameter
                    Else
                        PHNParameter = Mid(RX_Buffer, i1 + 1, Len(RX_Buffer) - (i1 + 1) - (Len(RX_Buffer) - i2))
                        PHNCommand = CharUsedForComm & "=PHN-" & strCommand & "," & PHNParameter
                    End If
                Else
                    PHNCommand = ""
                End If
            ElseIf InStr(RX_Buffer, "PHN:=*!") > 0 Then
                i1 = 1
                i2 = InStr(i1 + 1, RX_Buffer, "PHN:")
                If i2 > 0 Then
                    If NumChr13ToFind > 1 Then
                        ' In this branch i3 starts at the "PHN:" position, so extra markers extend
                        ' the parameter past the header into the reply body.
                        i3 = i2
                        For I = 2 To NumChr13ToFind
                            i2 = InStr(i2 + 1, RX_Buffer, "0" & Chr(13))
                            If i2 > 0 Then
                                i3 = i2
                            Else
                                Exit For
                            End If
                        Next I
                        PHNParameter = Mid(RX_Buffer, i1, i3 - i1)
                        PHNCommand = CharUsedForComm & "=PHN-" & strCommand & "," & PHNParameter
                    Else
                        PHNParameter = Mid(RX_Buffer, i1, i2 - i1)
                        PHNCommand = CharUsedForComm & "=PHN-" & strCommand & "," & PHNParameter
                    End If
                Else
                    PHNCommand = ""
                End If
            Else
                PHNCommand = ""
            End If
            ' The shared receive buffer is cleared before returning.
            RxMessage = ""
            cmdPHN_CmdOLD = PHNCommand
        End If
ecp:
    End Function

    ''' <summary>
    ''' Same contract as cmdPHN_CmdOLD, but it uses cached privDeviceFw when set and supports the
    ''' TCP/IP envelope via DeviceDestination and DeviceSource.
    ''' </summary>
    Private Function cmdPHN_Cmd(ByVal strCommand As String, Optional ByVal CallingFormName As String = "", Optional ByVal NewTimeWait As Integer = 0, Optional ByVal NumChr13ToFind As Integer = 1, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        On Error GoTo ecp

        Dim I, i1, i2, i3 As Integer
        Dim RX_Buffer As String
        Dim PHNCommand As String
        Dim PHNParameter As String
        Dim deviceversion As String = ""
        Dim DeviceVersionToELab As String
        DeviceVersionToELab = "0" & Chr(13)

        ' Only the TCP/IP path uses the destination and source; the serial path passes empty
        ' strings to cmdVER.
        If CallingFormName = "TCPIP" Then
            If privDeviceFw = "" Then
                deviceversion = cmdVER(CommType, True, DeviceDestination, DeviceSource)
            Else
                deviceversion = privDeviceFw & " ->"
            End If
            If deviceversion <> "" Then
                'Estrazione dal buffer del risultato
                i1 = InStr(deviceversion, ".")
                If i1 > 0 Then
                    i2 = InStr(i1 + 1, deviceversion, ".")
                    If i2 <= 0 Then
                        Exit Function
                    End If
                    i3 = InStr(i2 + 1, deviceversion, " ->")
                    deviceversion = Mid(deviceversion, i2 + 1, i3 - i2 - 1)
                    deviceversion = Replace(deviceversion, ".", "")
                    If CInt(deviceversion) >= CnstIntFwNewVersion Then
                        DeviceVersionToELab = "=*!" & vbCrLf
                    Else
                        DeviceVersionToELab = "0" & Chr(13)
                    End If
                End If

                TxMessage = ""
                cmdPHN_Cmd = ""

                TxMessage = CharUsedForComm & "=PHN-" & strCommand

                ' The frame that WriteSerial sends is this enveloped form, ending in "*!".
                TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "=PHN-" & strCommand & "*!"

                RxON = True
                WriteSerial(CallingFormName)

                'Provo a lanciare un thread che legge dalla seriale il buffer di update.
                Dim threadin As Threading.Thread = New Threading.Thread(AddressOf ricevi)
                ' As in cmdIGPW, the receive thread and the RxON wait loop must both run before
                ' ReadSerial; the loop ends only when RxON is cleared elsewhere.
                threadin.Start("*!" & vbCrLf)

                Do While RxON
                    Windows.Forms.Application.DoEvents()
                    System.Threading.Thread.Sleep(200)
                Loop

                If Not ReadSerial(False, CallingFormName, NewTimeWait, DeviceVersionToELab) Then
                    Exit Function
                End If

                RX_Buffer = RxMessage
                ' Over TCP/IP only the "contains" form is parsed: the parameter is the text before
                ' the first "PHN:" after position 1. The start-of-buffer form is not checked
                ' separately here.
                If InStr(RX_Buffer, "PHN:=*!") > 0 Then
                    i1 = 1
                    i2 = InStr(i1 + 1, RX_Buffer, "PHN:")
                    If i2 > 0 Then
                        If NumChr13ToFind > 1 Then
                            i3 = i2
                            For I = 2 To NumChr13ToFind
                                i2 = InStr(i2 + 1, RX_Buffer, "0" & Chr(13))
                                If i2 > 0 Then
                                    i3 = i2
                                Else
                                    Exit For
                                End If
                            Next I
                            ' i3 begins at the "PHN:" position, so with NumChr13ToFind above 1 the
                            ' parameter runs up to the last "0" CR found after it.
                            PHNParameter = Mid(RX_Buffer, i1, i3 - i1)
                            PHNCommand = CharUsedForComm & "=PHN-" & strCommand & "," & PHNParameter
                        Else
                            PHNParameter = Mid(RX_Buffer, i1, i2 - i1)
                            PHNCommand = CharUsedForComm & "=PHN-" & strCommand & "," & PHNParameter
                        End If
                    Else
                        PHNCommand = ""
                    End If
                Else
                    PHNCommand = ""
                End If
                RxMessage = ""
                cmdPHN_Cmd = PHNCommand

            End If
        Else
            ' The serial path matches cmdPHN_CmdOLD except for the privDeviceFw shortcut.
            If privDeviceFw = "" Then
                deviceversion = cmdVER(CommType, True, "", "")
            Else
                deviceversion = privDeviceFw & " ->"
            End If
            If deviceversion <> "" Then
                'Estrazione dal buffer del risultato
                i1 = InStr(deviceversion, ".")
                If i1 > 0 Then
                    i2 = InStr(i1 + 1, deviceversion, ".")
                    If i2 <= 0 Then
                        Exit Function
                    End If
                    i3 = InStr(i2 + 1, deviceversion, " ->")
                    deviceversion = Mid(deviceversion, i2 + 1, i3 - i2 - 1)
                    deviceversion = Replace(deviceversion, ".", "")
                    If CInt(deviceversion) >= CnstIntFwNewVersion Then
                        DeviceVersionToELab = "=*!" & vbCrLf
                    Else
                        DeviceVersionToELab = "0" & Chr(13)
                    End If
                End If

                TxMessage = ""
                cmdPHN_Cmd = ""

                TxMessage = CharUsedForComm & "=PHN-" & strCommand

                WriteSerial(CallingFormName)
                If Not ReadSerial(False, CallingFormName, NewTimeWait, DeviceVersionToELab) Then
                    Exit Function
                End If
                RX_Buffer = RxMessage
                ' Both reply shapes are handled here, as in cmdPHN_CmdOLD, because the serial
                ' reply may or may not begin with the PHN header.
                If Mid(RX_Buffer, 1, 7) = "PHN:=*!" Then
                    i1 = InStr(RX_Buffer, "*!") + 2
                    i2 = InStr(i1 + 1, RX_Buffer, "0" & Chr(13))
                    If i2 > 0 Then
                        If NumChr13ToFind > 1 Then
                            i3 = i2
                            For I = 2 To NumChr13ToFind
                                i2 = InStr(i2 + 1, RX_Buffer, "0" & Chr(13))
                                If i2 > 0 Then
                                    i3 = i2
                                Else
                                    Exit For
                                End If
                            Next I
                            PHNParameter = Mid(RX_Buffer, i1 + 1, Len(RX_Buffer) - (i1 + 1) - (Len(RX_Buffer) - i3))
                            PHNCommand = CharUsedForComm & "=PHN-" & strCommand & "," & PHNParameter
                        Else
                            PHNParameter = Mid(RX_Buffer, i1 + 1, Len(RX_Buffer) - (i1 + 1) - (Len(RX_Buffer) - i2))
                            PHNCommand = CharUsedForComm & "=PHN-" & strCommand & "," & PHNParameter
                        End If
                    Else
                        PHNCommand = ""
                    End If
                ElseIf InStr(RX_Buffer, "PHN:=*!") > 0 Then
                    i1 = 1
                    i2 = InStr(i1 + 1, RX_Buffer, "PHN:")
                    If i2 > 0 Then
                        If NumChr13ToFind > 1 Then
                            i3 = i2
                            For I = 2 To NumChr13ToFind
                                i2 = InStr(i2 + 1, RX_Buffer, "0" & Chr(13))
                                If i2 > 0 Then
                                    i3 = i2
                                Else
                                    Exit For
                                End If
                            Next I
                            PHNParameter = Mid(RX_Buffer, i1, i3 - i1)
                            PHNCommand = CharUsedForComm & "=PHN-" & strCommand & "," & PHNParameter
                        Else
                            PHNParameter = Mid(RX_Buffer, i1, i2 - i1)
                            PHNCommand = CharUsedForComm & "=PHN-" & strCommand & "," & PHNParameter
                        End If
                    Else
                        PHNCommand = ""
                    End If
                Else
                    PHNCommand = ""
                End If
                RxMessage = ""
                cmdPHN_Cmd = PHNCommand
            End If
        End If
' Runtime errors, such as a non-numeric version part, end here with the result unset or "".
ecp:
    End Function

#End Region

#Region "QNM"
    ''' <summary>
    ''' Needs no version check: it sends "&lt;QNM" and reads until "*!" CR LF. It returns "&lt;QNM,"
    ''' plus the trimmed reply text, or "" when the reply lacks the header or a CR LF after it.
    ''' </summary>
    Private Function cmdQNMOLD(Optional ByVal CallingFormName As String = "") As String
        On Error GoTo ecp

        Dim I As Integer
        Dim I1 As Integer
        Dim RX_Buffer As String
        Dim QNMTxt As String
        Dim TmpQNM As String

        TxMessage = ""
        cmdQNMOLD = ""

        TxMessage = CharUsedForComm & "<QNM"

        WriteSerial(CallingFormName)
        If Not ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) Then
            Exit Function
        End If
        RX_Buffer = RxMessage
        If Mid(RX_Buffer, 1, 4) = "QNM:" Then
            I = InStr(RX_Buffer, ":")
            ' I1 only confirms that a CR LF follows the colon; the text itself is cut by length
            ' below.
            I1 = InStr(I + 1, RX_Buffer, vbCrLf)
            If I1 > 0 Then
                ' Everything after the colon is kept, then the final five characters are dropped.
                ' Example: 12 characters after the colon leave the first 7. Trim then strips
                ' surrounding spaces.
                TmpQNM = Mid(RX_Buffer, I + 1)
                TmpQNM = Mid(TmpQNM, 1, Len(TmpQNM) - 5)
                QNMTxt = CharUsedForComm & "<QNM," & Trim(TmpQNM)
            Else
                QNMTxt = ""
            End If
        Else
            QNMTxt = ""
        End If
        RxMessage = ""
        cmdQNMOLD = QNMTxt

ecp:
    End Function

#End Region

End Class
