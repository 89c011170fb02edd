' Reads and writes a device's GPRS and FTP settings (APN name, user and password, FTP server,
' port, user and password) through the device commands cmdIGP and cmdIGPW. Both methods first get
' a firmware version, from the cached privDeviceFw or else from cmdVER. They reduce it to the
' number after its second dot and refuse to go on when that number reaches CnstIntFwNewVersion.
' The same number decides whether one field in the read layout is two characters wider. Each
' method holds the shared Busy flag while it runs, returns at once if Busy is already set, and
' clears it on every exit path shown.
Imports VB = Microsoft.VisualBasic

Imports clsNaNo.NaNoProtocol.lowlevel


Partial Public Class NaNoProtocol




    'Const Fw version upload


    'Const TAG Size


#Region "IO GPRS FTP Parameters"
    ''' <summary>
    ''' Returns the seven settings as one comma-separated string, "ERROR" on a refused version or a
    ''' bad reply, and an empty string when Busy was already set or an exception was caught before
    ''' any result was assigned.
    ''' </summary>
    Private Function privGetGPRS_FTPModeParameters(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        Dim ris As String
        Dim indexPoint1 As Integer
        Dim indexPoint2 As Integer
        Dim indexPtvirg As Integer
        Dim strReturn As String
        Dim a1 As String
        Dim b1 As String
        Dim c1 As String
        Dim d1 As String
        Dim a2 As String
        Dim b2 As String
        Dim c2 As String
        Dim strVersion As String
        Dim DeviceFw As String
        Dim FwWhitespace As String
        ' Starts at 0 and becomes 2 only for firmware whose reduced version number is above 100.
        ' It widens the field read at the fourth offset and shifts every field after it by the
        ' same amount.
        FwWhitespace = 0

        b1 = ""
        c1 = ""
        strReturn = ""
        strVersion = ""
        DeviceFw = ""
        ris = ""
        'inizializzo l'errore
        privGetGPRS_FTPModeParameters = ""

        Try

            ' Busy guards against overlapping device exchanges. Returning here leaves Busy
            ' untouched because another call owns it.
            If Busy = True Then
                Exit Function
            End If
            Busy = True
            ' The TCPIP branch forwards DeviceDestination and DeviceSource to every command. The
            ' serial branch below passes empty strings and ignores them.
            If CommType = "TCPIP" Then
                If privDeviceFw = "" Then
                    strVersion = cmdVER(CommType, True, DeviceDestination, DeviceSource)
                    'Controllo che non ci sia per caso una versione anche gestita del tipo <VER,2.14.2016>
                    'In quel caso va tolto il . aggiuntivo e spostato il separatore da Ptvirg "."
                    'per gli algoritmi di controllo
                Else
                    ' Appends " ->" so a cached version has the same terminator that the parsing
                    ' below looks for in a cmdVER reply.
                    strVersion = privDeviceFw + " ->"
                End If

                '18.10.0->
                If strVersion <> "" Then
                    ' Only a string with two dots is reduced. Without any dot, strVersion is kept
                    ' whole and goes straight to the CInt comparison below.
                    indexPoint1 = InStr(strVersion, ".")
                    If indexPoint1 > 0 Then
                        indexPoint2 = InStr(indexPoint1 + 1, strVersion, ".")
                        If indexPoint2 > 0 Then
                            indexPtvirg = InStr(indexPoint2 + 1, strVersion, " ->")
                            ' Takes the text between the second dot and " ->". For example,
                            ' "18.10.0 ->" has dots at 3 and 6 and " ->" at 8, so Mid(s, 7, 1)
                            ' gives "0". "2.14.2016 ->" gives "2016".
                            strVersion = Mid(strVersion, indexPoint2 + 1, indexPtvirg - indexPoint2 - 1)
                            ' Removes any further dots so CInt can read the rest. With "2.14.2016
                            ' ->" the value 2016 is above 100, so FwWhitespace becomes 2; with
                            ' "18.10.0 ->" it stays 0.
                            strVersion = Replace(strVersion, ".", "")
                            '41018 correct value
                            If CInt(strVersion) > 100 Then FwWhitespace = 2
                        Else
                            ' One dot but no second dot counts as an unreadable version.
                            privGetGPRS_FTPModeParameters = "ERROR"
                            Busy = False
                            Exit Function
                        End If
                    End If
                Else
                    'Error
                    privGetGPRS_FTPModeParameters = "ERROR"
                    Busy = False
                    Exit Function
                End If


                ' Firmware at or above CnstIntFwNewVersion is refused here, before any device
                ' command is sent.
                If CInt(strVersion) >= CnstIntFwNewVersion Then
                    privGetGPRS_FTPModeParameters = "ERROR"
                    Busy = False
                    Exit Function
                End If


                ' Asks the device for the "C" group. A valid reply starts with CharUsedForComm
                ' followed by "<IGPC,".
                strReturn = cmdIGP("C", CommType, DeviceDestination, DeviceSource)
                If Mid(strReturn, 1, 7) = CharUsedForComm + "<IGPC," Then
                    ' The payload starts at position 8, just after the seven-character header
                    ' checked above. That header length holds when CharUsedForComm is one
                    ' character.
                    ris = Mid(strReturn, 8)
                    'APN Name
                    a1 = Decripto("RenleRen", Mid(ris, 1, MaxLenGPRSNames), CommType, False, 0, 200, DeviceDestination, DeviceSource)
                    'APN User
                    b1 = Decripto("RenleRen", Mid(ris, MaxLenGPRSNames + 1, MaxLenGPRSUsrPwds), CommType, False, 0, 200, DeviceDestination, DeviceSource)
                    'APN Pwd
                    c1 = Decripto("RenleRen", Mid(ris, MaxLenGPRSNames + MaxLenGPRSUsrPwds + 1, MaxLenGPRSUsrPwds), CommType, False, 0, 200, DeviceDestination, DeviceSource)
                    'FTP Server
                    d1 = Decripto("RenleRen", Mid(ris, MaxLenGPRSNames + 2 * MaxLenGPRSUsrPwds + 1, MaxLenGPRSPort + FwWhitespace), CommType, False, 0, 200, DeviceDestination, DeviceSource)
                    'Server User
                    a2 = Decripto("RenleRen", Mid(ris, MaxLenGPRSNames + 2 * MaxLenGPRSUsrPwds + MaxLenGPRSPort + FwWhitespace + 1, MaxLenGPRSNames), CommType, False, 0, 200, DeviceDestination, DeviceSource)
                    'Server Pwd
                    b2 = Decripto("RenleRen", Mid(ris, 2 * MaxLenGPRSNames + 2 * MaxLenGPRSUsrPwds + MaxLenGPRSPort + FwWhitespace + 1, MaxLenGPRSUsrPwds), CommType, False, 0, 200, DeviceDestination, DeviceSource)
                    'FTP PORT
                    c2 = Decripto("RenleRen", Mid(ris, 2 * MaxLenGPRSNames + 3 * MaxLenGPRSUsrPwds + MaxLenGPRSPort + FwWhitespace + 1, MaxLenGPRSUsrPwds), CommType, False, 0, 200, DeviceDestination, DeviceSource)
                    ' Removes Chr(255) from each decoded field, so shorter values come back
                    ' without padding.
                    a1 = Replace(a1, Chr(255), "")
                    b1 = Replace(b1, Chr(255), "")
                    c1 = Replace(c1, Chr(255), "")
                    d1 = Replace(d1, Chr(255), "")
                    a2 = Replace(a2, Chr(255), "")
                    b2 = Replace(b2, Chr(255), "")
                    c2 = Replace(c2, Chr(255), "")
                    ' Output order is a1, b1, c1, a2, d1, b2, c2, so the value read at the fifth
                    ' offset comes before the one read at the fourth. Callers that split on commas
                    ' rely on this order, and a comma inside any value shifts every later field.
                    privGetGPRS_FTPModeParameters = a1 + "," + b1 + "," + c1 + "," + a2 + "," + d1 + "," + b2 + "," + c2

                Else
                    privGetGPRS_FTPModeParameters = "ERROR"
                End If
            Else
                'SERIAL
                If privDeviceFw = "" Then
                    ' Same version reduction and refusal as the TCPIP branch, but cmdVER gets
                    ' empty destination and source.
                    strVersion = cmdVER(CommType, True, "", "")
                    'Controllo che non ci sia per caso una versione anche gestita del tipo <VER,2.14.2016>
                    'In quel caso va tolto il . aggiuntivo e spostato il separatore da Ptvirg "."
                    'per gli algoritmi di controllo
                Else
                    strVersion = privDeviceFw + " ->"
                End If

                '18.10.0->
                If strVersion <> "" Then
                    indexPoint1 = InStr(strVersion, ".")
                    If indexPoint1 > 0 Then
                        indexPoint2 = InStr(indexPoint1 + 1, strVersion, ".")
                        If indexPoint2 > 0 Then
                            indexPtvirg = InStr(indexPoint2 + 1, strVersion, " ->")
                            strVersion = Mid(strVersion, indexPoint2 + 1, indexPtvirg - indexPoint2 - 1)
                            strVersion = Replace(strVersion, ".", "")
                            '41018 correct value
                            If CInt(strVersion) > 100 Then FwWhitespace = 2
                        Else
                            privGetGPRS_FTPModeParameters = "ERROR"
                            Busy = False
                            Exit Function
                        End If
                    End If
                Else
                    'Error
                    privGetGPRS_FTPModeParameters = "ERROR"
                    Busy = False
                    Exit Function
                End If


                If CInt(strVersion) >= CnstIntFwNewVersion Then
                    privGetGPRS_FTPModeParameters = "ERROR"
                    Busy = False
                    Exit Function
                End If


                ' Same fixed-offset layout as the TCPIP branch, with FwWhitespace shifting the
                ' fields after the fourth one.
                strReturn = cmdIGP("C", CommType, "", "")
                If Mid(strReturn, 1, 7) = CharUsedForComm + "<IGPC," Then
                    ris = Mid(strReturn, 8)
                    'APN Name
                    a1 = Decripto("RenleRen", Mid(ris, 1, MaxLenGPRSNames), CommType, False, 0, 200, "", "")
                    'APN User
                    b1 = Decripto("RenleRen", Mid(ris, MaxLenGPRSNames + 1, MaxLenGPRSUsrPwds), CommType, False, 0, 200, "", "")
                    'APN Pwd
                    c1 = Decripto("RenleRen", Mid(ris, MaxLenGPRSNames + MaxLenGPRSUsrPwds + 1, MaxLenGPRSUsrPwds), CommType, False, 0, 200, "", "")
                    'FTP Server
                    d1 = Decripto("RenleRen", Mid(ris, MaxLenGPRSNames + 2 * MaxLenGPRSUsrPwds + 1, MaxLenGPRSPort + FwWhitespace), CommType, False, 0, 200, "", "")
                    'Server User
                    a2 = Decripto("RenleRen", Mid(ris, MaxLenGPRSNames + 2 * MaxLenGPRSUsrPwds + MaxLenGPRSPort + FwWhitespace + 1, MaxLenGPRSNames), CommType, False, 0, 200, "", "")
                    'Server Pwd
                    b2 = Decripto("RenleRen", Mid(ris, 2 * MaxLenGPRSNames + 2 * MaxLenGPRSUsrPwds + MaxLenGPRSPort + FwWhitespace + 1, MaxLenGPRSUsrPwds), CommType, False, 0, 200, "", "")
                    'FTP PORT
                    c2 = Decripto("RenleRen", Mid(ris, 2 * MaxLenGPRSNames + 3 * MaxLenGPRSUsrPwds + MaxLenGPRSPort + FwWhitespace + 1, MaxLenGPRSUsrPwds), CommType, False, 0, 200, "", "")
                    a1 = Replace(a1, Chr(255), "")
                    b1 = Replace(b1, Chr(255), "")
                    c1 = Replace(c1, Chr(255), "")
                    d1 = Replace(d1, Chr(255), "")
                    a2 = Replace(a2, Chr(255), "")
                    b2 = Replace(b2, Chr(255), "")
                    c2 = Replace(c2, Chr(255), "")
                    ' Only the serial branch also strips double quotes from every field. The TCPIP
                    ' branch returns them unchanged.
                    a1 = Replace(a1, """", "")
                    b1 = Replace(b1, """", "")
                    c1 = Replace(c1, """", "")
                    d1 = Replace(d1, """", "")
                    a2 = Replace(a2, """", "")
                    b2 = Replace(b2, """", "")
                    c2 = Replace(c2, """", "")
                    privGetGPRS_FTPModeParameters = a1 + "," + b1 + "," + c1 + "," + a2 + "," + d1 + "," + b2 + "," + c2
                Else
                    privGetGPRS_FTPModeParameters = "ERROR"
                End If

            End If
            ' Cleared here on normal completion. The Catch below clears it when an exception is
            ' raised, so Busy is never left set by a failure inside the Try.
            Busy = False
        Catch ex As Exception
            ' The exception is swallowed, and the result keeps whatever was assigned before the
            ' failure. It is shown in a message box only when boolShowError is set.
            Busy = False
            If boolShowError = True Then
                MsgBox(ex.Message)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when both writes below are acknowledged. It returns False on a busy
    ''' device, a refused or unreadable version, a rejected write or an exception.
    ''' </summary>
    Private Function privSetGPRS_FTPModeParameters(ByVal strAPNName As String, _
                                                ByVal strAPNUser As String, _
                                                ByVal strAPNPwd As String, _
                                                ByVal strServerFTPName As String, _
                                                ByVal strServerFTPPort As String, _
                                                ByVal strServerFTPUser As String, _
                                                ByVal strServerFTPPwd As String, _
                                                Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean


        Dim strReturn As String
        Dim strVersion As String
        Dim indexPoint1 As Integer
        Dim indexPoint2 As Integer
        Dim indexPtvirg As Integer
        Dim privSetGPRS_FTPModeParameters_SET As Boolean
        Dim FwWhitespace As String
        ' Computed the same way as in the read method but not used by the writes. The write
        ' commands take the values as separate parameters, not a fixed-offset payload.
        FwWhitespace = 0

        strReturn = ""
        strVersion = ""
        privSetGPRS_FTPModeParameters_SET = False
        Try
            ' Leaves through Exit Function without assigning anything, so the result is the
            ' Boolean default, False.
            If Busy = True Then
                Exit Function
            End If
            'setto busy il programma
            Busy = True
            If CommType = "TCPIP" Then
                If privDeviceFw = "" Then
                    strVersion = cmdVER(CommType, True, DeviceDestination, DeviceSource)
                    'Controllo che non ci sia per caso una versione anche gestita del tipo <VER,2.14.2016>
                    'In quel caso va tolto il . aggiuntivo e spostato il separatore da Ptvirg "."
                    'per gli algoritmi di controllo
                Else
                    strVersion = privDeviceFw + " ->"
                End If

                '18.10.0->
                If strVersion <> "" Then
                    indexPoint1 = InStr(strVersion, ".")
                    If indexPoint1 > 0 Then
                        indexPoint2 = InStr(indexPoint1 + 1, strVersion, ".")
                        If indexPoint2 > 0 Then
                            indexPtvirg = InStr(indexPoint2 + 1, strVersion, " ->")
                            strVersion = Mid(strVersion, indexPoint2 + 1, indexPtvirg - indexPoint2 - 1)
                            strVersion = Replace(strVersion, ".", "")
                            '41018 correct value
                            If CInt(strVersion) > 100 Then FwWhitespace = 2
                        Else
                            ' Assigning the function name and then Exit Function returns False
                            ' directly, bypassing the Return at the end.
                            privSetGPRS_FTPModeParameters = False
                            Busy = False
                            Exit Function
                        End If
                    End If
                Else
                    'Error
                    privSetGPRS_FTPModeParameters = False
                    Busy = False
                    Exit Function
                End If


                ' Newer firmware is refused before anything is written, so the device is left
                ' unchanged.
                If CInt(strVersion) >= CnstIntFwNewVersion Then
                    privSetGPRS_FTPModeParameters = False
                    Busy = False
                    Exit Function
                End If

                ' Writes the APN group ("A") first, with an empty port argument since that group
                ' has no port.
                strReturn = cmdIGPW("C", "A", strAPNName, strAPNUser, strAPNPwd, "", CommType, True, DeviceDestination, DeviceSource)
                If Mid(strReturn, 1, 6) = "IGPWOK" Then
                    ' The FTP group ("F") is sent only after the APN write is acknowledged.
                    ' Nothing here undoes the APN write when this second write is not
                    ' acknowledged.
                    strReturn = cmdIGPW("C", "F", strServerFTPName, strServerFTPUser, strServerFTPPwd, strServerFTPPort, CommType, True, DeviceDestination, DeviceSource)
                    If Mid(strReturn, 1, 6) = "IGPWOK" Then
                        privSetGPRS_FTPModeParameters_SET = True
                    End If
                End If
            Else
                'SERIAL
                If privDeviceFw = "" Then
                    strVersion = cmdVER(CommType, True, "", "")
                    'Controllo che non ci sia per caso una versione anche gestita del tipo <VER,2.14.2016>
                    'In quel caso va tolto il . aggiuntivo e spostato il separatore da Ptvirg "."
                    'per gli algoritmi di controllo
                Else
                    strVersion = privDeviceFw + " ->"
                End If

                '18.10.0->
                If strVersion <> "" Then
                    indexPoint1 = InStr(strVersion, ".")
                    If indexPoint1 > 0 Then
                        indexPoint2 = InStr(indexPoint1 + 1, strVersion, ".")
                        If indexPoint2 > 0 Then
                            indexPtvirg = InStr(indexPoint2 + 1, strVersion, " ->")
                            strVersion = Mid(strVersion, indexPoint2 + 1, indexPtvirg - indexPoint2 - 1)
                            strVersion = Replace(strVersion, ".", "")
                            '41018 correct value
                            If CInt(strVersion) > 100 Then FwWhitespace = 2
                        Else
                            privSetGPRS_FTPModeParameters = False
                            Busy = False
                            Exit Function
                        End If
                    End If
                Else
                    'Error
                    privSetGPRS_FTPModeParameters = False
                    Busy = False
                    Exit Function
                End If


                If CInt(strVersion) >= CnstIntFwNewVersion Then
                    privSetGPRS_FTPModeParameters = False
                    Busy = False
                    Exit Function
                End If
                ' Same two-step write as the TCPIP branch, with empty destination and source.
                strReturn = cmdIGPW("C", "A", strAPNName, strAPNUser, strAPNPwd, "", CommType, True, "", "")
                If Mid(strReturn, 1, 6) = "IGPWOK" Then
                    strReturn = cmdIGPW("C", "F", strServerFTPName, strServerFTPUser, strServerFTPPwd, strServerFTPPort, CommType, True, "", "")
                    If Mid(strReturn, 1, 6) = "IGPWOK" Then
                        privSetGPRS_FTPModeParameters_SET = True
                    End If
                End If
            End If
            ' Busy is cleared before the result is returned, whether or not both writes succeeded.
            Busy = False
        Catch exc As Exception
            Busy = False
            If boolShowError = True Then
                MsgBox(exc.Message)
            End If
        End Try
        ' The local flag becomes True only in the innermost success branch, so a caught exception
        ' at any point still returns False.
        Return privSetGPRS_FTPModeParameters_SET
    End Function
#End Region


End Class
