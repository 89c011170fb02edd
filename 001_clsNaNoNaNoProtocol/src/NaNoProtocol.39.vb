' Writes a device configuration read from a file into the connected unit through the class's
' command calls, and sends a raw command on its own. privWriteWTConfig hands XML files to
' fromFileToEprom. For other files it asks the device for its version, parses the file's hex-coded
' lines into EPROM blocks, GPRS fields, up to thirty parameter strings and several named text
' fields, and checks the file against the device. It then takes the shared Busy flag and sends a
' fixed sequence of write commands, checking most replies for their "...OK" prefix. A failed step
' jumps to the Continua label, which releases Busy if this call took it and reports an error.
' privSendCOMStreaming stores a command in TxMessage and writes it, guarded by the same Busy flag.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports System.Net.Sockets
Imports System.Runtime.InteropServices

Partial Public Class NaNoProtocol
    Implements _NaNoProtocol
    ''' <summary>
    ''' Returns True for an XML file as soon as fromFileToEprom returns, whatever that call did. For
    ''' other files it returns True only after every checked write step succeeds. Every other exit
    ''' leaves the result False, because it is set to False on entering the Try block.
    ''' </summary>
    Private Function privWriteWTConfig(ByVal strConfigSourceFileNameWithPath As String, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean
        Dim cwtrw As New CwtReaderWriter
        If cwtrw.IsXMLCwtFile(strConfigSourceFileNameWithPath) Then
            fromFileToEprom(strConfigSourceFileNameWithPath, DeviceDestination, DeviceSource)
            privWriteWTConfig = True
            Exit Function
        End If
        ' Records whether WaitAndTakeBusy ran, so the Catch block and Continua clear Busy only
        ' when this call set it.
        Dim boolBusyTaken As Boolean = False
        Try
            privWriteWTConfig = False
            Dim objSR As StreamReader
            Dim strLetto As String = ""
            ' These starting values go unchanged to every Decripto call made while parsing. They
            ' are replaced by the current date only just before cmdORGW.
            Dim intDay As Integer = 17
            Dim intMonth As Integer = 13
            Dim intYear As Integer
            Dim intHour As Integer
            Dim intMinute As Integer
            Dim intSecond As Integer
            Dim intWeekDay As Integer
            Dim int1 As Int64
            Dim intPositionTrak As Integer = 0
            Dim strArgument As String = ""
            Dim strGlobalPassword As String = ""
            Dim strConfigurationFwVersion As String = ""
            Dim strData As String = ""
            Dim strDati As String = ""
            Dim intNextEprom As Integer = 0
            Dim intCounterEprom As Int64
            Dim lngMemLoc As Int64 = 0
            ' The three arrays grow together, one entry per EPROM line. Index 0 exists from the
            ' start, so a file with no EPROM lines leaves lngMemLoc at 0 and fails the block-count
            ' check.
            Dim asMemLoc(0) As String
            Dim asNByLoc(0) As String
            Dim asData(0) As String
            Dim strDevice As String = ""
            ' Holds thirty slots, 0 to 29. Every slot is later padded and sent, so slots with no
            ' matching file line go out as padding only. A thirty-first variable line would index
            ' past the end and end up in the Catch block.
            Dim strPar(29) As String
            Dim strCharLine As String = ""
            Dim strValueToWrite As String = ""
            Dim strFwWT18 As String = ""
            Dim strFwWT22 As String = ""
            Dim strFwWT20 As String = ""
            Dim strFwWT21 As String = ""
            Dim strFwWT29 As String = ""
            Dim strFwWT26 As String = ""
            Dim strFwWT27 As String = ""
            Dim strFwWT28 As String = ""
            Dim strFwWT16 As String = ""
            Dim strFwWT19 As String = ""
            Dim strFwWT17 As String = ""
            Dim strFwWT23 As String = ""
            Dim strFwWT24 As String = ""
            Dim strFwWT25 As String = ""
            Dim strFwWT30 As String = ""
            Dim strFwWT31 As String = ""
            Dim strFwWT32 As String = ""
            Dim lngChunkType As Int64 = 0
            Dim strDeviceGSMGPRSType As String = ""
            Dim strConfigurationFileVersion As String = "100"
            ' Added to every GPRS port field width. It becomes 2 when the device version number
            ' parsed below is above 100, which moves each later field offset along by 2 for every
            ' port field before it.
            Dim strMemoriaExtra As String = CStr(0)

            ' Takes the text between the second '.' and " ->" of the cmdVER reply and removes any
            ' dots. For example, "1.0.120 ->" has dots at 2 and 4 and " ->" at 8, so Mid gives
            ' "120", which is over 100. An empty reply is an error. A reply with only one dot
            ' exits with False and no message. A reply with no dot keeps the whole reply as the
            ' version.
            strDeviceGSMGPRSType = cmdVER(CommType, True, DeviceDestination, DeviceSource)
            If strDeviceGSMGPRSType = "" Then
                GoTo Continua
            Else
                Dim intPointFirst As Integer
                Dim intPointSecond As Integer
                Dim intPos As Integer
                intPointFirst = InStr(strDeviceGSMGPRSType, ".")
                If intPointFirst > 0 Then
                    intPointSecond = InStr(intPointFirst + 1, strDeviceGSMGPRSType, ".")
                    If intPointSecond > 0 Then
                        intPos = InStr(intPointSecond + 1, strDeviceGSMGPRSType, " ->")
                        strDeviceGSMGPRSType = Mid(strDeviceGSMGPRSType, intPointSecond + 1, intPos - intPointSecond - 1)
                        strDeviceGSMGPRSType = Replace(strDeviceGSMGPRSType, ".", "")
                        If CInt(strDeviceGSMGPRSType) > 100 Then
                            strMemoriaExtra = CStr(2)
                        End If
                    Else
                        'NON E' UN DEVICE GSM GPRS
                        Exit Function
                    End If
                Else
                    'NON E' UN DEVICE GSM GPRS
                End If
            End If

            ' Clears these shared class fields before the file is read.
            strTipoWTOrigine = ""
            strConfigurationFwVersion = ""
            strMemoriaCrittata = ""
            asMemLoc(0) = ""
            asNByLoc(0) = ""
            asData(0) = ""
            strDevice = strConfigSourceFileNameWithPath
            objSR = New StreamReader(strDevice)
            ' Finally closes the reader on every exit from the loop, including a GoTo Continua or
            ' an exception.
            Try
            ' Starts at -1 so the first variable line is stored in strPar(0).
            intCounterEprom = -1
            Do Until objSR.EndOfStream
                strLetto = objSR.ReadLine()
                ' Lines starting with "~" carry metadata. Every other line must start with a
                ' six-digit hex chunk type.
                If Mid(strLetto, 1, 1) = "~" Then 'INFO AGGIUNTIVA
                    If InStr(UCase(strLetto), "~* CHECKSUM:") > 0 Then
                        strData = ""
                        ' Keeps the text after the first colon, drops its last character and trims
                        ' it, then turns each hex pair into one character. For example, " 4142;"
                        ' becomes "4142" and then "AB".
                        strLetto = Mid(strLetto, InStr(strLetto, ":") + 1)
                        strLetto = Trim(Mid(strLetto, 1, Len(strLetto) - 1))
                        For int1 = 1 To Len(strLetto) Step 2
                            strData = strData & Chr(CInt("&H" & Mid(strLetto, int1, 2)))
                        Next
                        ' The decrypted value, with every "A" removed, must equal privDeviceType
                        ' for the file to be accepted.
                        strGlobalPassword = Decripto("RenleRen", strData, CommType, True, intDay, intMonth, DeviceDestination, DeviceSource)
                        If InStr(strGlobalPassword, "A") > 0 Then
                            strGlobalPassword = Replace(strGlobalPassword, "A", "")
                        End If
                    End If
                    ' Sets the file version, which defaults to "100". It picks the GPRS field
                    ' layout and the IGPW groups sent, and is compared with the device version.
                    If InStr(UCase(strLetto), "~* FW:") > 0 Then
                        strData = ""
                        strLetto = Mid(strLetto, InStr(strLetto, ":") + 1)
                        strLetto = Trim(Mid(strLetto, 1, Len(strLetto) - 1))
                        strConfigurationFileVersion = strLetto
                    End If
                Else
                    ' A data line is a six-hex-digit type, one separator column, then data from
                    ' column 8 up to but not including the last character. For example,
                    ' "010000:0A0B;" gives type &H10000 and data "0A0B", which is 2 bytes.
                    If IsNumeric("&H" & Mid(strLetto, 1, 6)) Then
                        lngChunkType = CLng("&H" & Mid(strLetto, 1, 6))
                        ' Types below &H30000 are EPROM blocks. They stay as raw hex, and their
                        ' byte count is half the hex length.
                        If lngChunkType < &H30000L Then 'INFO EPROM
                            ReDim Preserve asMemLoc(lngMemLoc)
                            ReDim Preserve asNByLoc(lngMemLoc)
                            ReDim Preserve asData(lngMemLoc)
                            asMemLoc(lngMemLoc) = Mid(strLetto, 1, 6)
                            asData(lngMemLoc) = Mid(strLetto, 8, Len(strLetto) - 8)
                            asNByLoc(lngMemLoc) = Len(asData(lngMemLoc)) / 2
                            lngMemLoc = lngMemLoc + 1
                        ElseIf lngChunkType = &H40000 Then 'INFO GPRS
                            strData = ""
                            strLetto = Mid(strLetto, 8, Len(strLetto) - 8)
                            For int1 = 1 To Len(strLetto) Step 2
                                strData = strData & Chr(CInt("&H" & Mid(strLetto, int1, 2)))
                            Next
                            ' Files at or above CnstIntFwNewVersion use name, user/password,
                            ' user/password, name, port, name, port. Older files use name, two
                            ' user/password widths, port, name, three user/password widths, port.
                            ' Fields a layout lacks are set to "".
                            If CInt(strConfigurationFileVersion) >= CnstIntFwNewVersion Then
                                strFwWT18 = Decripto("RenleRen", Mid(strData, 1, MaxLenGPRSNames), CommType, True, intDay, intMonth, DeviceDestination, DeviceSource)
                                strFwWT20 = Decripto("RenleRen", Mid(strData, MaxLenGPRSNames + 1, MaxLenGPRSUsrPwds), CommType, True, intDay, intMonth, DeviceDestination, DeviceSource)
                                strFwWT19 = Decripto("RenleRen", Mid(strData, MaxLenGPRSNames + MaxLenGPRSUsrPwds + 1, MaxLenGPRSUsrPwds), CommType, True, intDay, intMonth, DeviceDestination, DeviceSource)
                                strFwWT26 = ""
                                strFwWT25 = ""
                                strFwWT28 = ""
                                strFwWT27 = ""

                                strFwWT16 = Decripto("RenleRen", Mid(strData, MaxLenGPRSNames + 2 * MaxLenGPRSUsrPwds + 1, MaxLenGPRSNames), CommType, True, intDay, intMonth, DeviceDestination, DeviceSource)
                                strFwWT24 = Decripto("RenleRen", Mid(strData, 2 * MaxLenGPRSNames + 2 * MaxLenGPRSUsrPwds + 1, MaxLenGPRSPort + CDbl(strMemoriaExtra)), CommType, True, intDay, intMonth, DeviceDestination, DeviceSource)

                                strFwWT17 = Decripto("RenleRen", Mid(strData, 2 * MaxLenGPRSNames + 2 * MaxLenGPRSUsrPwds + MaxLenGPRSPort + CDbl(strMemoriaExtra) + 1, MaxLenGPRSNames), CommType, True, intDay, intMonth, DeviceDestination, DeviceSource)
                                strFwWT23 = Decripto("RenleRen", Mid(strData, 3 * MaxLenGPRSNames + 2 * MaxLenGPRSUsrPwds + MaxLenGPRSPort + CDbl(strMemoriaExtra) + 1, MaxLenGPRSPort + CDbl(strMemoriaExtra)), CommType, True, intDay, intMonth, DeviceDestination, DeviceSource)
                            Else
                                strFwWT18 = Decripto("RenleRen", Mid(strData, 1, MaxLenGPRSNames), CommType, True, intDay, intMonth, DeviceDestination, DeviceSource)
                                strFwWT20 = Decripto("RenleRen", Mid(strData, MaxLenGPRSNames + 1, MaxLenGPRSUsrPwds), CommType, True, intDay, intMonth, DeviceDestination, DeviceSource)
                                strFwWT19 = Decripto("RenleRen", Mid(strData, MaxLenGPRSNames + MaxLenGPRSUsrPwds + 1, MaxLenGPRSUsrPwds), CommType, True, intDay, intMonth, DeviceDestination, DeviceSource)

                                strFwWT26 = Decripto("RenleRen", Mid(strData, MaxLenGPRSNames + 2 * MaxLenGPRSUsrPwds + 1, MaxLenGPRSPort + CDbl(strMemoriaExtra)), CommType, True, intDay, intMonth, DeviceDestination, DeviceSource)
                                strFwWT25 = Decripto("RenleRen", Mid(strData, MaxLenGPRSNames + 2 * MaxLenGPRSUsrPwds + MaxLenGPRSPort + CDbl(strMemoriaExtra) + 1, MaxLenGPRSNames), CommType, True, intDay, intMonth, DeviceDestination, DeviceSource)
                                strFwWT28 = Decripto("RenleRen", Mid(strData, 2 * MaxLenGPRSNames + 2 * MaxLenGPRSUsrPwds + MaxLenGPRSPort + CDbl(strMemoriaExtra) + 1, MaxLenGPRSUsrPwds), CommType, True, intDay, intMonth, DeviceDestination, DeviceSource)

                                strFwWT27 = Decripto("RenleRen", Mid(strData, 2 * MaxLenGPRSNames + 3 * MaxLenGPRSUsrPwds + MaxLenGPRSPort + CDbl(strMemoriaExtra) + 1, MaxLenGPRSUsrPwds), CommType, True, intDay, intMonth, DeviceDestination, DeviceSource)
                                strFwWT16 = Decripto("RenleRen", Mid(strData, 2 * MaxLenGPRSNames + 4 * MaxLenGPRSUsrPwds + MaxLenGPRSPort + CDbl(strMemoriaExtra) + 1, MaxLenGPRSUsrPwds), CommType, True, intDay, intMonth, DeviceDestination, DeviceSource)

                                strFwWT24 = Decripto("RenleRen", Mid(strData, 2 * MaxLenGPRSNames + 5 * MaxLenGPRSUsrPwds + MaxLenGPRSPort + CDbl(strMemoriaExtra) + 1, MaxLenGPRSPort + CDbl(strMemoriaExtra)), CommType, True, intDay, intMonth, DeviceDestination, DeviceSource)
                                strFwWT17 = ""
                                strFwWT23 = ""
                            End If
                        ElseIf lngChunkType > &H40000 And lngChunkType <> &H40031 And lngChunkType <> &H40032 And lngChunkType <> &H40033 And lngChunkType <> &H40034 And lngChunkType <> &H40035 And lngChunkType <> &H40036 Then 'VARIABLES
                            intCounterEprom = intCounterEprom + 1
                            strData = ""
                            If Mid(strLetto, 8, 1) <> ";" Then
                                strLetto = Mid(strLetto, 8, Len(strLetto) - 8)
                                For int1 = 1 To Len(strLetto) Step 2
                                    strData = strData & Chr(CInt("&H" & Mid(strLetto, int1, 2)))
                                Next
                            End If
                            strPar(intCounterEprom) = strData
                        ElseIf lngChunkType = &H40031 Then 'NAME DEVICE
                            strData = ""
                            If Mid(strLetto, 8, 1) <> ";" Then
                                strLetto = Mid(strLetto, 8, Len(strLetto) - 8)
                                For int1 = 1 To Len(strLetto) Step 2
                                    strData = strData & Chr(CInt("&H" & Mid(strLetto, int1, 2)))
                                Next
                            End If
                            strFwWT29 = strData
                        ElseIf lngChunkType = &H40032 Then 'NAME OWNER
                            strData = ""
                            If Mid(strLetto, 8, 1) <> ";" Then
                                strLetto = Mid(strLetto, 8, Len(strLetto) - 8)
                                For int1 = 1 To Len(strLetto) Step 2
                                    strData = strData & Chr(CInt("&H" & Mid(strLetto, int1, 2)))
                                Next
                            End If
                            strFwWT31 = strData
                        ElseIf lngChunkType = &H40033 Then 'NAME ADDRESS
                            strData = ""
                            If Mid(strLetto, 8, 1) <> ";" Then
                                strLetto = Mid(strLetto, 8, Len(strLetto) - 8)
                                For int1 = 1 To Len(strLetto) Step 2
                                    strData = strData & Chr(CInt("&H" & Mid(strLetto, int1, 2)))
                                Next
                            End If
                            strFwWT21 = strData
                        ElseIf lngChunkType = &H40034 Then 'CAUSALE
                            strData = ""
                            If Mid(strLetto, 8, 1) <> ";" Then
                                strLetto = Mid(strLetto, 8, Len(strLetto) - 8)
                                For int1 = 1 To Len(strLetto) Step 2
                                    strData = strData & Chr(CInt("&H" & Mid(strLetto, int1, 2)))
                                Next
                            End If
                            strFwWT30 = strData
                        ElseIf lngChunkType = &H40035 Then 'Node Name
                            strData = ""
                            If Mid(strLetto, 8, 1) <> ";" Then
                                strLetto = Mid(strLetto, 8, Len(strLetto) - 8)
                                For int1 = 1 To Len(strLetto) Step 2
                                    strData = strData & Chr(CInt("&H" & Mid(strLetto, int1, 2)))
                                Next
                            End If
                            strFwWT22 = strData
                        ElseIf lngChunkType = &H40036 Then 'MANAGEMENT TYPE
                            strData = ""
                            If Mid(strLetto, 8, 1) <> ";" Then
                                strLetto = Mid(strLetto, 8, Len(strLetto) - 8)
                                For int1 = 1 To Len(strLetto) Step 2
                                    strData = strData & Chr(CInt("&H" & Mid(strLetto, int1, 2)))
                                Next
                            End If
                            strFwWT32 = strData
                        Else
                            ' Types from &H30000 up to and including &H40000, other than &H40000
                            ' itself, abort the write.
                            GoTo Continua
                        End If
                    Else
                        ' A line whose first six characters are not hex also aborts. This includes
                        ' a blank line, because "&H" alone is not numeric.
                        GoTo Continua
                    End If
                End If
            Loop
            Finally
                objSR.Close()
            End Try

            ' Rejects the file when its password does not match privDeviceType. It also rejects it
            ' when the device version and the file version fall on opposite sides of
            ' CnstIntFwNewVersion.
            If strGlobalPassword <> Me.privDeviceType Or ((CDbl(strDeviceGSMGPRSType) < CnstIntFwNewVersion) And (CDbl(strConfigurationFileVersion) >= CnstIntFwNewVersion)) Or ((CDbl(strConfigurationFileVersion) < CnstIntFwNewVersion) And (CDbl(strDeviceGSMGPRSType) >= CnstIntFwNewVersion)) Then
                If boolShowError Then MsgBox("The selected config file is not good for the device connected!", MsgBoxStyle.Critical, "")
                Exit Function
            End If

            ' Only files with exactly 5 or 6 EPROM blocks are written.
            intNextEprom = 6
            If lngMemLoc = intNextEprom Or lngMemLoc = intNextEprom - 1 Then
            Else
                If boolShowError Then MsgBox("Cannot execute!", MsgBoxStyle.Critical, "")
                Exit Function
            End If

            ' Busy is taken only after every check on the file passes, so the earlier exits have
            ' nothing to release.
            WaitAndTakeBusy()
            boolBusyTaken = True

            For int1 = 0 To lngMemLoc - 1
                ' Writes each block with its byte count left-padded to six digits, so 2 becomes
                ' "000002". The first reply without "GDHWOK" stops the sequence.
                strDati = cmdGDW("H", asMemLoc(int1), Right("000000" & asNByLoc(int1), 6), asData(int1), CommType, DeviceDestination, DeviceSource)
                If Mid(strDati, 1, 6) <> "GDHWOK" Then
                    GoTo Continua
                End If
            Next
            strValueToWrite = ""
            ' Builds an 18-character pad: tabs for devices at or above CnstIntFwNewVersion, NUL
            ' characters for older ones.
            For int1 = 0 To 17
                If CDbl(strDeviceGSMGPRSType) >= CnstIntFwNewVersion Then
                    strValueToWrite = strValueToWrite + vbTab
                Else
                    strValueToWrite = strValueToWrite + Chr(0)
                End If
            Next
            strCharLine = ""
            ' Pads or cuts each parameter to exactly 18 characters, then adds one more pad. The
            ' line sent is always 31 × 18 = 558 characters, and an empty parameter becomes 18 pad
            ' characters.
            For int1 = 0 To 29
                strArgument = Left(strPar(int1) + strValueToWrite, 18)
                strCharLine = strCharLine & strArgument
            Next
            strCharLine = strCharLine + strValueToWrite
            strDati = cmdSCSW(strCharLine, CommType, DeviceDestination, DeviceSource)
            If Mid(strDati, 1, 6) <> "SCSWOK" Then
                GoTo Continua
            End If

            'SCRIVE MEMORIA PARAMETRI MODIFICABILI

            strDati = cmdVRSW(strFwWT31, strFwWT29, strFwWT21, CommType, DeviceDestination, DeviceSource)
            If Mid(strDati, 1, 6) <> "VRSWOK" Then
            End If
            strDati = cmdVRAW(strFwWT30, strFwWT22, strFwWT32, CommType, DeviceDestination, DeviceSource)
            If Mid(strDati, 1, 6) <> "VRAWOK" Then
            End If

            ' Reads one value at "00002B". A reply starting with "GD," gives a position from its
            ' next three characters. If those characters do not parse, the position stays 15. Any
            ' other reply is an error.
            strDati = cmdGD("D", "00002B", "000001", CommType, DeviceDestination, DeviceSource)
            If Mid(strDati, 1, 3) = "GD," Then
                intPositionTrak = 15
                Try
                    intPositionTrak = CInt(Mid(strDati, 4, 3))
                Catch
                    System.Windows.Forms.Application.DoEvents()
                End Try
            Else
                GoTo Continua
            End If

            ' Sets the device clock from local time, using the last two digits of the year and a
            ' weekday counted from Monday as 1.
            intDay = DateAndTime.Day(Now)
            intMonth = Month(Now)
            intYear = CInt(Right(CStr(Year(Now)), 2))
            intHour = Hour(Now)
            intMinute = Minute(Now)
            intSecond = Second(Now)
            intWeekDay = Weekday(Now, FirstDayOfWeek.Monday)

            strDati = cmdORGW(intDay, intMonth, intYear, intHour, intMinute, intSecond, intWeekDay, intPositionTrak, CommType, DeviceDestination, DeviceSource)
            If Mid(strDati, 1, 6) <> "ORGWOK" Then
                GoTo Continua
            End If

            ' Group "A" is sent from the first name field and the two user/password fields, for
            ' both layouts.
            strDati = cmdIGPW("C", "A", strFwWT18, strFwWT20, strFwWT19, "", CommType, False, DeviceDestination, DeviceSource)
            If Mid(strDati, 1, 6) <> "IGPWOK" Then
                GoTo Continua
            End If

            ' Only older files send group "F". Newer files skip it.
            If CInt(strConfigurationFileVersion) >= CnstIntFwNewVersion Then
                System.Windows.Forms.Application.DoEvents()
            Else
                strDati = cmdIGPW("C", "F", strFwWT25, strFwWT28, strFwWT27, strFwWT26, CommType, False, DeviceDestination, DeviceSource)
                If Mid(strDati, 1, 6) <> "IGPWOK" Then
                    GoTo Continua
                End If
            End If

            ' Group "G" is always sent. For newer files its reply is checked here and group "B"
            ' follows. For older files the reply is checked only after Busy has been released.
            strDati = cmdIGPW("C", "G", "", "", strFwWT16, strFwWT24, CommType, False, DeviceDestination, DeviceSource)
            If CInt(strConfigurationFileVersion) >= CnstIntFwNewVersion Then
                If Mid(strDati, 1, 6) <> "IGPWOK" Then
                    GoTo Continua
                End If
                strDati = cmdIGPW("C", "B", "", "", strFwWT17, strFwWT23, CommType, False, DeviceDestination, DeviceSource)
                If Mid(strDati, 1, 6) <> "IGPWOK" Then
                    GoTo Continua
                End If
            End If

            ' Busy is cleared before the last reply check. If that check fails, Continua clears it
            ' again because boolBusyTaken is still True.
            Busy = False
            If Mid(strDati, 1, 6) <> "IGPWOK" Then
                GoTo Continua
            End If


            privWriteWTConfig = True
            Exit Function
        Catch ex As Exception
            ' An exception returns False and releases Busy only if this call took it. The message
            ' is shown only when boolShowError is set.
            If boolBusyTaken Then Busy = False
            If boolShowError Then MsgBox(ex.Message)
            Err.Clear()
            Exit Function
        End Try
' Reached by GoTo from any failed step. It returns False after releasing Busy if this call took
' it, and shows a generic error when boolShowError is set.
Continua:
        If boolBusyTaken Then Busy = False
        If boolShowError Then MsgBox("Error!", MsgBoxStyle.Critical, "")
        Err.Clear()
        Exit Function

    End Function
    ''' <summary>
    ''' Returns False at once, without waiting, if Busy is already set. Otherwise it stores the
    ''' command in TxMessage, calls WriteSerialAskConn with the current CommType, clears Busy and
    ''' returns True. An exception clears Busy and returns False.
    ''' </summary>
    Private Function privSendCOMStreaming(ByVal strCommand As String) As Boolean
        Dim RxMessage As String = ""
        Dim Checksum As String = ""
        Dim Fletcher As String = ""

        Try
            privSendCOMStreaming = False

            If Busy Then Exit Function
            Busy = True

            TxMessage = ""
            TxMessage = strCommand
            WriteSerialAskConn(Me.CommType)
            Busy = False
            privSendCOMStreaming = True
        Catch ex As Exception
            Busy = False
            If boolShowError Then MsgBox(ex.Message)
        End Try
    End Function
End Class
