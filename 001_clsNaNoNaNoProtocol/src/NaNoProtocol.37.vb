' Downloads the instrument's event backup log and turns it into one semicolon-separated text
' string, also kept row by row in matrBackup. Over TCPIP with firmware below 55 or unknown, the
' records are read as raw memory with cmdGD and arranged into matrStr here; with newer firmware
' and over USB, the cmdBKP reply is checked and matrStr is decoded as it stands after that call.
' Each record starts with a two-hex-digit event code, which is turned into a localized
' description, and its date comes from a 32-bit seconds count. The shared Busy flag keeps calls
' from overlapping and is cleared on every exit after the guard, and privKeepConnection is called
' during long decodes. The _OLD variant refuses TCPIP and picks the date layout from the parsed
' firmware version.
Imports LowLevel.DateTools
Imports LowLevel
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms

Partial Public Class NaNoProtocol
    Implements _NaNoProtocol


#Region " Private Menbers "

    ' matrice che rappresenta i dati dell'ultimo Backup

    ' indica se lo strumento stato occupato

#End Region

#Region " Private Methods "

    ' Restituisce la matrice matrBackup reimpostata per poter essere visualizzata per ultimo accendimento 
    Private Function privGetBackUpEvents(Optional ByVal DeviceDestination As String = "", _
                                        Optional ByVal DeviceSource As String = "", _
                                        Optional ByVal strFW As String = "") As String

        Dim IntLoop As Integer
        Dim i As Integer
        Dim strRes As String = ""
        Dim strdate As String = ""
        IntLoop = 0
        Dim iyear As String = ""
        Dim strFwLocal As String = ""

        Dim ifound As Integer = 0
        Dim iFound2 As Integer = 0
        Dim ilast As Integer = 0
        Dim Buf As String = ""


        ' A call made while Busy is already set returns the empty string at once; after that, each
        ' return path and each exception handler clears Busy before leaving, so the flag does not
        ' stay raised once this method ends.
        Try

            'Per gestire KeepConnection.
            ' se lo strumento impegnato si esce
            If (Busy = True) Then Return strRes

            ' impostiamo il flag che indica lo strumento impegnato
            Busy = True

            Dim strRisp As String = ""

            Dim iEventsStartAddress As Integer
            Dim iEventsBytesToRead As Integer

            ' Se TCPIP
            If (CommType = "TCPIP") Then

                Try

                    ' The firmware string is compared with its dots removed, so "5.4" becomes 54
                    ' and takes this raw-memory path, while "5.5" becomes 55 and uses cmdBKP; an
                    ' empty strFW also lands here, and a non-numeric one makes CInt throw into the
                    ' TCPIP handler, which returns "ERROR".
                    If strFW = "" OrElse CInt(Replace(strFW, ".", "")) < 55 Then

                        ' leggiamo il numero di eventi disponibili

                        Dim intEventi As Integer = -1

                        Busy = True

                        ' Addresses and lengths go to cmdGD as six-character strings, left-padded
                        ' with zeros by prefixing "000000" and keeping the rightmost six
                        ' characters.
                        strRisp = cmdGD("H", Right("000000" & cnstNumBkUpH, 6), Right("000000" & cnstLenghtNumBkUp, 6), CommType, DeviceDestination, DeviceSource)

                        If Mid(strRisp, 1, 3) = "GD," Then

                            Try
                                ' The count is the hex text between the "GD," prefix and the "<*!"
                                ' marker; for a reply "GD,1F<*!..." InStr finds the marker at 6,
                                ' the length is 6-3-1 = 2, and "1F" gives 31 events.
                                intEventi = CInt("&H" & Mid(strRisp, 4, InStr(strRisp, "<*!") - 3 - 1))

                            Catch ex As Exception

                                Busy = False
                                strRes = "ERROR"
                                Return strRes

                            End Try

                            ' Salvataggio dell'evento corrente 

                            Dim iCurEventLocation As Long

                            ' With more stored events than can be returned, only the last
                            ' MaxNumReturnedBkUp records are fetched; otherwise the area has not
                            ' been filled past its start and is read in two pieces below.
                            If intEventi > MaxNumReturnedBkUp Then

                                ' calcolo a quale locazione di memoria si trova il backup
                                iCurEventLocation = CLng("&H" & Right("000000" & cnstBackUp_New1, 6)) + (intEventi - MaxNumReturnedBkUp) * cnstLenghtBackUpNew

                                strRisp = cmdGD("H", Right("000000" & Hex(iCurEventLocation), 6), Right("000000" & MaxNumReturnedBkUp * cnstLenghtBackUpNew, 6), CommType, DeviceDestination, DeviceSource)
                                If Mid(strRisp, 1, 3) = "GD," Then
                                    ReDim matrStr(0 To MaxNumReturnedBkUp - 1)
                                    ' carichiamo gli eventi
                                    For i = MaxNumReturnedBkUp - 1 To 0 Step -1
                                        ' Each record is cnstLenghtBackUpNew bytes, or twice that
                                        ' in hex characters, and the first record after "GD," goes
                                        ' into the highest index; with three records of L bytes,
                                        ' matrStr(2) starts at position 4, matrStr(1) at 4+2L and
                                        ' matrStr(0) at 4+4L.
                                        matrStr(i) = Mid(strRisp, 4 + cnstLenghtBackUpNew * 2 * (UBound(matrStr) - i), cnstLenghtBackUpNew * 2)
                                    Next


                                Else
                                    Busy = False
                                    strRes = "ERROR"
                                    Return strRes


                                End If

                            Else

                                ' caso in cui numero bkup disponibili minore di MaxNumReturnedBkUp
                                ' il numero di backup vale intEventi

                                strRisp = cmdGD("H", Right("000000" & cnstBackUp_New1, 6), Right("000000" & intEventi * cnstLenghtBackUpNew, 6), CommType, DeviceDestination, DeviceSource)

                                If Mid(strRisp, 1, 3) = "GD," Then

                                    ' inseriamo in testa i blocchi di memoria MaxNumReturnedBkUp - intEventi x cnstLenghtBackUpNew


                                    Dim strResult As String = strRisp

                                    ' The missing (MaxNumReturnedBkUp - intEventi) records are
                                    ' taken from the end of the area, so the read starts that many
                                    ' records before the byte after cnstBackUp_NewLast; with a
                                    ' maximum of 10 and 4 events, 6 records are read from the
                                    ' tail.
                                    iCurEventLocation = CLng("&H" & cnstBackUp_NewLast) + 1 - (MaxNumReturnedBkUp - intEventi) * cnstLenghtBackUpNew

                                    strRisp = cmdGD("H", Right("000000" & Hex(iCurEventLocation), 6), Right("000000" & (MaxNumReturnedBkUp - intEventi) * cnstLenghtBackUpNew, 6), CommType, DeviceDestination, DeviceSource)

                                    If Mid(strRisp, 1, 3) = "GD," Then
                                        Dim strRicomp As String
                                        ' The last five characters of the tail reply are dropped
                                        ' so the head reply's data, without its "GD," prefix,
                                        ' follows straight on; the combined string keeps the
                                        ' tail's "GD," at the front, so it splits with the same
                                        ' offsets as the single-read case.
                                        strRicomp = Mid(strRisp, 1, Len(strRisp) - 5) & Mid(strResult, 4)

                                        ReDim matrStr(0 To MaxNumReturnedBkUp - 1)
                                        ' carichiamo gli eventi
                                        For i = MaxNumReturnedBkUp - 1 To 0 Step -1
                                            matrStr(i) = Mid(strRicomp, 4 + cnstLenghtBackUpNew * 2 * (UBound(matrStr) - i), cnstLenghtBackUpNew * 2)
                                        Next

                                    Else
                                        Busy = False
                                        strRes = "ERROR"
                                        Return strRes

                                    End If


                                Else
                                    Busy = False
                                    strRes = "ERROR"
                                    Return strRes


                                End If
                            End If

                            ' compilazione matrice matrBackup

                            Dim dataCiclo As Date
                            dataCiclo = Now

                            ' A single empty record means there is nothing to decode, and the
                            ' empty string is returned rather than "ERROR".
                            If UBound(matrStr) = 0 And matrStr(0) = "" Then
                                Busy = False
                                Return strRes
                            End If
                            i = 0
                            Dim iRowData As DateTime
                            Dim strRowData As String
                            For intRow As Integer = LBound(matrStr) To UBound(matrStr)

                                Application.DoEvents()

                                ' inteval keepconnection
                                If intRow Mod TAGSIZE = 0 Then
                                    ' Every TAGSIZE rows, if more than 15 seconds have passed
                                    ' since the last check, Busy is lowered only for the duration
                                    ' of the privKeepConnection call and then raised again, and
                                    ' the timer restarts.
                                    If DateDiff(DateInterval.Second, dataCiclo, Now) > 15 Then
                                        Busy = False
                                        privKeepConnection()
                                        Busy = True
                                        dataCiclo = Now
                                        Application.DoEvents()
                                    End If
                                End If

                                Dim strData As String = ""
                                Dim strOra As String = ""
                                Dim strMinuti As String = ""
                                Dim stranno As String = ""
                                Dim strmese As String = ""
                                Dim strgiorno As String = ""

                                ' The characters from position 3 are eight hex digits of seconds
                                ' since 1970-01-01 UTC: multiplying by 10000000 gives 100-ns
                                ' ticks, and adding 116444736000000000 moves the origin to the
                                ' FILETIME epoch of 1601; for example, "00015180" is 86400 seconds
                                ' and gives 1970-01-02 00:00 UTC.
                                iRowData = DateTime.FromFileTimeUtc(10000000 * CLng("&H" & Mid(matrStr(intRow), 3, 8)) + 116444736000000000)
                                strRowData = formattadataora(iRowData)

                                ' The six two-character fields are cut from fixed positions in the
                                ' text returned by formattadataora, so they depend on that layout
                                ' staying the same.
                                strData = Mid(strRowData, 9, 2)
                                strOra = Mid(strRowData, 6, 2)

                                stranno = Mid(strRowData, 3, 2)
                                strmese = Mid(strRowData, 12, 2)
                                strgiorno = Mid(strRowData, 15, 2)
                                strMinuti = Mid(strRowData, 18, 2)

                                ' The fields are reordered and joined with commas; both TCPIP
                                ' paths append two spaces, while the USB path does not.
                                strRowData = strData & "," & strOra & "," & stranno & "," & strmese &
                                            "," & strgiorno & "," & strMinuti & "  "

                                ' Both arrays grow by one element per row, so after the loop they
                                ' hold exactly as many rows as were decoded, and matrBackupHex is
                                ' kept at the same length.
                                ReDim Preserve matrBackup(0 To i)
                                ReDim Preserve matrBackupHex(0 To i)

                                Try

                                    ' cerchiamo dalla nostra risorsa la str localizzata
                                    Dim strLocalized As String = ""
                                    ' LM is shared, and the fallback below leaves its LanguageMode
                                    ' changed, so language, path and mode are set again before
                                    ' every lookup.
                                    LM.language = enumLanguage.italian
                                    LM.PathResourceFile = Application.StartupPath

                                    LM.LanguageMode = enumLanguageMode.StringhePerDispositivo
                                    ' The resource id is 10000 plus the event code read as hex, so
                                    ' code "1A" looks up 10026, first among the device strings and
                                    ' then, if that gives "", among the internal strings.
                                    strLocalized = LM.GetString(10000 + CInt("&H" & Mid(matrStr(intRow), 1, 2)))
                                    If strLocalized = "" Then
                                        LM.language = enumLanguage.italian
                                        LM.PathResourceFile = Application.StartupPath

                                        LM.LanguageMode = enumLanguageMode.StringheInterneSLeSL96
                                        strLocalized = LM.GetString(10000 + CInt("&H" & Mid(matrStr(intRow), 1, 2)))
                                    End If

                                    ' Each row ends up as the date fields, then ",0x" with the raw
                                    ' event code, then the description and a closing ";", for
                                    ' example "...,0x1A,description;".
                                    matrBackup(i) = strRowData & ",0x" & Mid(matrStr(intRow), 1, 2) & "," & strLocalized & ";"

                                Catch ex As Exception
                                End Try

                                ' If the lookup or the code conversion throws, the empty Catch
                                ' leaves this element as Nothing, and concatenating Nothing adds
                                ' no text, so that event drops out of strRes while i still
                                ' advances.
                                strRes = strRes & matrBackup(i)

                                i = i + 1

                            Next

                            Busy = False
                            Return strRes

                        Else
                            Busy = False
                            strRes = "ERROR"
                            Return strRes

                        End If

                    Else
                        '-------------------------
                        ' Fw nuovo
                        '-------------------------
                        Busy = True

                        ' Newer firmware gets the whole backup through cmdBKP instead of reading
                        ' memory ranges.
                        strRisp = cmdBKP(False, CommType, DeviceDestination, DeviceSource)

                        ' The arrays are reset to a single "" first, so a failed download or an
                        ' empty matrStr leaves them holding just that.
                        ReDim matrBackup(0)
                        ReDim matrBackupHex(0)
                        matrBackup(0) = ""
                        matrBackupHex(0) = ""

                        ' Only a reply starting with "BKPDWNOK" leads to decoding; matrStr is then
                        ' read as it stands after the cmdBKP call.
                        If Mid(strRisp, 1, 8) = "BKPDWNOK" Then
                            Dim dataCiclo As Date
                            dataCiclo = Now

                            If UBound(matrStr) = 0 And matrStr(0) = "" Then
                                Busy = False
                                Return strRes
                            End If
                            i = 0
                            Dim iRowData As DateTime
                            Dim strRowData As String
                            For intRow As Integer = LBound(matrStr) To UBound(matrStr)

                                Application.DoEvents()

                                ' inteval keepconnection
                                If intRow Mod TAGSIZE = 0 Then
                                    If DateDiff(DateInterval.Second, dataCiclo, Now) > 15 Then
                                        Busy = False
                                        privKeepConnection()
                                        Busy = True
                                        dataCiclo = Now
                                        Application.DoEvents()
                                    End If
                                End If

                                Dim strData As String = ""
                                Dim strOra As String = ""
                                Dim strMinuti As String = ""
                                Dim stranno As String = ""
                                Dim strmese As String = ""
                                Dim strgiorno As String = ""

                                iRowData = DateTime.FromFileTimeUtc(10000000 * CLng("&H" & Mid(matrStr(intRow), 3, 8)) + 116444736000000000)
                                strRowData = formattadataora(iRowData)

                                strData = Mid(strRowData, 9, 2)
                                strOra = Mid(strRowData, 6, 2)

                                stranno = Mid(strRowData, 3, 2)
                                strmese = Mid(strRowData, 12, 2)
                                strgiorno = Mid(strRowData, 15, 2)
                                strMinuti = Mid(strRowData, 18, 2)

                                strRowData = strData & "," & strOra & "," & stranno & "," & strmese &
                                            "," & strgiorno & "," & strMinuti & "  "


                                ReDim Preserve matrBackup(0 To i)
                                ReDim Preserve matrBackupHex(0 To i)

                                Try

                                    ' cerchiamo dalla nostra risorsa la str localizzata
                                    Dim strLocalized As String = ""
                                    LM.language = enumLanguage.italian
                                    LM.PathResourceFile = Application.StartupPath

                                    LM.LanguageMode = enumLanguageMode.StringhePerDispositivo
                                    strLocalized = LM.GetString(10000 + CInt("&H" & Mid(matrStr(intRow), 1, 2)))
                                    If strLocalized = "" Then
                                        LM.language = enumLanguage.italian
                                        LM.PathResourceFile = Application.StartupPath

                                        LM.LanguageMode = enumLanguageMode.StringheInterneSLeSL96
                                        strLocalized = LM.GetString(10000 + CInt("&H" & Mid(matrStr(intRow), 1, 2)))
                                    End If

                                    matrBackup(i) = strRowData & ",0x" & Mid(matrStr(intRow), 1, 2) & "," & strLocalized & ";"

                                Catch ex As Exception
                                End Try

                                strRes = strRes & matrBackup(i)

                                i = i + 1


                            Next

                        Else
                            ' On a failed download the arrays keep their single empty element and
                            ' Busy is cleared below.
                            strRes = "ERROR"

                        End If

                        Busy = False
                        Return strRes
                    End If

                Catch ex As Exception

                    ' Any exception on the TCPIP branch, including a bad firmware number or an
                    ' unparsable reply, clears Busy and returns "ERROR" instead of partial text.
                    Busy = False
                    strRes = "ERROR"
                    Return strRes

                End Try

            Else
                '-------------------------
                ' USB
                '-------------------------

                Busy = True

                ' Over USB the destination and source addresses are passed as empty strings.
                strRisp = cmdBKP(False, CommType, "", "")

                ReDim matrBackup(0)
                ReDim matrBackupHex(0)
                matrBackup(0) = ""
                matrBackupHex(0) = ""

                If Mid(strRisp, 1, 8) = "BKPDWNOK" Then
                    Dim dataCiclo As Date
                    dataCiclo = Now

                    If UBound(matrStr) = 0 And matrStr(0) = "" Then
                        Busy = False
                        Return strRes
                    End If
                    i = 0
                    Dim iRowData As DateTime
                    Dim strRowData As String
                    For intRow As Integer = LBound(matrStr) To UBound(matrStr)

                        Application.DoEvents()

                        ' inteval keepconnection
                        If intRow Mod TAGSIZE = 0 Then
                            If DateDiff(DateInterval.Second, dataCiclo, Now) > 15 Then
                                Busy = False
                                privKeepConnection()
                                Busy = True
                                dataCiclo = Now
                                Application.DoEvents()
                            End If
                        End If

                        Dim strData As String = ""
                        Dim strOra As String = ""
                        Dim strMinuti As String = ""
                        Dim stranno As String = ""
                        Dim strmese As String = ""
                        Dim strgiorno As String = ""

                        iRowData = DateTime.FromFileTimeUtc(10000000 * CLng("&H" & Mid(matrStr(intRow), 3, 8)) + 116444736000000000)
                        strRowData = formattadataora(iRowData)

                        strData = Mid(strRowData, 9, 2)
                        strOra = Mid(strRowData, 6, 2)

                        stranno = Mid(strRowData, 3, 2)
                        strmese = Mid(strRowData, 12, 2)
                        strgiorno = Mid(strRowData, 15, 2)
                        strMinuti = Mid(strRowData, 18, 2)

                        ' Unlike the TCPIP rows, USB rows get no trailing spaces before the event
                        ' code.
                        strRowData = strData & "," & strOra & "," & stranno & "," & strmese &
                                    "," & strgiorno & "," & strMinuti

                        ReDim Preserve matrBackup(0 To i)
                        ReDim Preserve matrBackupHex(0 To i)

                        Try

                            ' cerchiamo dalla nostra risorsa la str localizzata
                            Dim strLocalized As String = ""
                            LM.language = enumLanguage.italian
                            LM.PathResourceFile = Application.StartupPath

                            LM.LanguageMode = enumLanguageMode.StringhePerDispositivo
                            ' The USB path uses ids from 11000 instead, so code "1A" looks up
                            ' 11026.
                            strLocalized = LM.GetString(11000 + CInt("&H" & Mid(matrStr(intRow), 1, 2)))
                            If strLocalized = "" Then
                                LM.language = enumLanguage.italian
                                LM.PathResourceFile = Application.StartupPath

                                LM.LanguageMode = enumLanguageMode.StringheInterneSLeSL96
                                strLocalized = LM.GetString(11000 + CInt("&H" & Mid(matrStr(intRow), 1, 2)))
                            End If

                            matrBackup(i) = strRowData & ",0x" & Mid(matrStr(intRow), 1, 2) & "," & strLocalized & ";"

                        Catch ex As Exception
                        End Try

                        strRes = strRes & matrBackup(i)

                        i = i + 1

                    Next

                Else
                    ' The text stays "ERROR" and falls through to the common Busy reset and return
                    ' below.
                    strRes = "ERROR"

                End If
            End If

            Busy = False

        Catch ex As Exception
            ' Exceptions outside the TCPIP branch are reported only when boolShowError is set, and
            ' whatever text has been built so far is returned.
            Busy = False
            If boolShowError = True Then MsgBox(ex.Message)

        End Try

        Return strRes
    End Function


    ''' <summary>
    ''' Earlier form of the USB download: it refuses TCPIP and chooses between two record layouts by
    ''' comparing the numeric firmware version with CnstIntFwNewVersion.
    ''' </summary>
    Private Function privGetBackUpEvents_OLD(Optional ByVal DeviceDestination As String = "", _
                                            Optional ByVal DeviceSource As String = "") As String

        Dim IntLoop As Integer
        Dim i As Integer
        Dim strRes As String = ""
        Dim strdate As String = ""
        IntLoop = 0
        Dim iyear As String = ""
        Dim strfw As String = ""

        Dim ifound As Integer = 0
        Dim iFound2 As Integer = 0
        Dim ilast As Integer = 0
        Dim Buf As String = ""

        Try

            'Per gestire KeepConnection.
            ' se lo strumento impegnato si esce
            If (Busy = True) Then Return strRes

            ' impostiamo il flag che indica lo strumento impegnato
            Busy = True

            ' TCPIP is rejected with "NOT AVAILABLE" after Busy is cleared.
            If (CommType = "TCPIP") Then
                Busy = False
                strRes = "NOT AVAILABLE"

                Return strRes
            End If

            Dim ver As String = ""
            ' A cached privDeviceFw gets " ->" appended so it parses the same way as a cmdVER
            ' reply; an empty version returns the empty string.
            If (privDeviceFw = "") Then
                ver = cmdVER(CommType, True, "", "")

            Else
                ver = privDeviceFw & " ->"
            End If

            If ver <> "" Then

                Dim k As Integer
                Dim j As Integer
                Dim i2 As Integer

                k = InStr(ver, ".")

                If k > 0 Then
                    j = InStr(k + 1, ver, ".")
                    If j > 0 Then
                        i2 = InStr(j + 1, ver, " ->")
                        ' The version is the text between the second dot and " ->", with dots
                        ' removed; for "X.Y.4.7 ->" the dots are at 2 and 4, the marker is at 8,
                        ' Mid takes "4.7", and ver becomes "47".
                        ver = Mid(ver, j + 1, i2 - j - 1)
                        ver = Replace(ver, ".", "")

                    Else
                        ' A version with only one dot returns the empty string; one with no dot
                        ' keeps the whole text, and the later CInt then throws into the outer
                        ' handler.
                        Busy = False
                        Return strRes

                    End If

                End If


            Else
                Busy = False
                Return strRes

            End If

            Dim strRisp As String = ""

            '-------------------------
            ' USB
            '-------------------------

            Busy = True

            strRisp = cmdBKP(False, CommType, "", "")

            ReDim matrBackup(0)
            ReDim matrBackupHex(0)
            matrBackup(0) = ""
            matrBackupHex(0) = ""

            If Mid(strRisp, 1, 8) = "BKPDWNOK" Then
                Dim dataCiclo As Date
                dataCiclo = Now

                If UBound(matrStr) = 0 And matrStr(0) = "" Then
                    Busy = False
                    Return strRes
                End If
                i = 0
                Dim iRowData As DateTime
                Dim strRowData As String
                For intRow As Integer = LBound(matrStr) To UBound(matrStr)

                    Application.DoEvents()

                    ' inteval keepconnection
                    If intRow Mod TAGSIZE = 0 Then
                        If DateDiff(DateInterval.Second, dataCiclo, Now) > 15 Then
                            Busy = False
                            privKeepConnection()
                            Busy = True
                            dataCiclo = Now
                            Application.DoEvents()
                        End If
                    End If

                    ' CInt(ver) is evaluated on every row, so a version text that is not numeric
                    ' throws here and ends the decode through the outer handler.
                    If CInt(ver) >= Me.CnstIntFwNewVersion Then
                        Dim strData As String = ""
                        Dim strOra As String = ""
                        Dim strMinuti As String = ""
                        Dim stranno As String = ""
                        Dim strmese As String = ""
                        Dim strgiorno As String = ""

                        ' The newer layout uses the same seconds-since-1970 conversion and
                        ' fixed-position field cutting as privGetBackUpEvents.
                        iRowData = DateTime.FromFileTimeUtc(10000000 * CLng("&H" & Mid(matrStr(intRow), 3, 8)) + 116444736000000000)
                        strRowData = formattadataora(iRowData)

                        strData = Mid(strRowData, 9, 2)
                        strOra = Mid(strRowData, 6, 2)

                        stranno = Mid(strRowData, 3, 2)
                        strmese = Mid(strRowData, 12, 2)
                        strgiorno = Mid(strRowData, 15, 2)
                        strMinuti = Mid(strRowData, 18, 2)

                        strRowData = strData & "," & strOra & "," & stranno & "," & strmese &
                                    "," & strgiorno & "," & strMinuti & "  "
                    Else
                        ' The older layout has no timestamp to convert: its date fields sit
                        ' directly in the record as two-character groups at positions 9, 11, 13, 3
                        ' and 5, and they are copied out in that order.
                        strRowData = Mid(matrStr(intRow), 9, 2) & "," & Mid(matrStr(intRow), 11, 2) & "," & Mid(matrStr(intRow), 13, 2) & "," & Mid(matrStr(intRow), 3, 2) &
                                    "," & Mid(matrStr(intRow), 5, 2)

                    End If


                    ReDim Preserve matrBackup(0 To i)
                    ReDim Preserve matrBackupHex(0 To i)

                    Try

                        ' The description comes from TrString with the id wrapped in "@" marks, so
                        ' event code "1A" is passed as "@10026@".
                        matrBackup(i) = strRowData & ",0x" & Mid(matrStr(intRow), 1, 2) & "," & TrString("@" & (10000 + CInt("&H" & Mid(matrStr(intRow), 1, 2))) & "@") & ";"

                    Catch ex As Exception
                    End Try

                    strRes = strRes & matrBackup(i)

                    i = i + 1

                Next

            Else
                ' A failed cmdBKP leaves the arrays at their single "" element and returns
                ' "ERROR".
                strRes = "ERROR"

            End If


            Busy = False


        Catch ex As Exception
            ' Any exception, including a failed version parse or conversion, clears Busy,
            ' optionally shows the message, and returns the text built so far.
            Busy = False
            If boolShowError = True Then MsgBox(ex.Message)

        End Try

        Return strRes
    End Function


#End Region

End Class
