' Reads, writes and erases entries of the SIM phone book on an attached phone by sending AT
' commands through cmdPHN_Cmd. It also keeps the two fast-key positions strTasto1 and strTasto2 in
' step with the device through cmdQNM and cmdQNMW. Every routine shares the Busy flag: it returns
' at once when Busy is already set, holds it while talking to the device and clears it on every
' exit path, including exceptions. A reply is accepted by comparing its first characters with
' CharUsedForComm followed by the echoed command. The phone-book routines refuse to run when
' CommType is TCPIP. Adding an entry with a fast key reads the whole phone book back through
' privGetSIMPhoneBook to learn which index the phone chose.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.IO.Ports
Imports Microsoft.Win32
Partial Public Class NaNoProtocol
	Implements _NaNoProtocol

#Region "Private Phone commands (used by public commands)"

    '********************************
    '         grab SIM phone book
    '********************************

    Private Function privGetSIMPhoneBook(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        ' Returns the SIM entries as records number,name,index,flag, each ended by a semicolon,
        ' where flag is <01> or <02> when the index matches a fast key. The result is empty when
        ' Busy is already set, NOT AVAILABLE over TCPIP, and ERROR when any reply lacks the
        ' expected echo.
        Dim tmpAns As String
        Dim achPhoneBook() As String
        Dim arrNameTel() As String
        Dim intIndexAch As Integer
        Dim lngIndexTel As Long
        Dim arrPhoneBook() As String
        Dim intFirstCharNum As Integer
        Dim intLastCharNum As Integer
        Dim strValues As String
        Dim tmpTel As String
        Dim Ris As String
        Dim Desc As String
        Dim IsDataIn As Boolean
        Dim intPosNoDigit As Integer

        tmpAns = ""
        Desc = ""
        tmpTel = ""
        IsDataIn = False
        Ris = ""
        privGetSIMPhoneBook = ""

        Try
            If Busy = True Then Exit Function
            Busy = True
            If CommType = "TCPIP" Then
                privGetSIMPhoneBook = "NOT AVAILABLE"
                Busy = False
                Exit Function
            End If
            ' Selects SIM storage first, so the CPBR commands that follow read the SIM entries.
            ' The 14-character prefix check works out only when CharUsedForComm is a single
            ' character.
            tmpAns = cmdPHN_Cmd("AT+CPBS=" & Chr(34) & "SM" & Chr(34), CommType, TAGSIZE, 1, "", "")
            If Mid(tmpAns, 1, 14) = CharUsedForComm & "=PHN-AT+CPBS=" Then
                'retrieve the range
                Busy = True
                tmpAns = cmdPHN_Cmd("AT+CPBR=?", CommType, TAGSIZE, 1, "", "")
                ' nuova descrizione di "+CPBR: (1-250),20,14" e "+CPBR: (1-250),20,30"
                If Mid(tmpAns, 1, 15) = CharUsedForComm & "=PHN-AT+CPBR=?" Then
                    ' The upper bound runs from the first '-' after the echo up to the first ')'.
                    ' For a reply ending +CPBR: (1-250),20,14, Desc becomes 250 and the next
                    ' command reads entries 1 to 250 in one request.
                    intFirstCharNum = InStr(16, tmpAns, "-")
                    intLastCharNum = InStr(tmpAns, ")")
                    Desc = Mid(tmpAns, intFirstCharNum + 1, intLastCharNum - intFirstCharNum - 1)
                    Busy = True
                    tmpAns = cmdPHN_Cmd("AT+CPBR=1," & Desc, CommType, TAGSIZE, 1, "", "")
                    If Mid(tmpAns, 1, 15) = CharUsedForComm & "=PHN-AT+CPBR=1" Then

                        'retrieve Phone book in SIM
                        achPhoneBook = Split(tmpAns, "+CPBR:")

                        Busy = True
                        ' Reads the stored fast keys. CInt followed by CStr drops leading zeros,
                        ' so a field 005 becomes 5 and can be compared with the trimmed entry
                        ' index below. A failed read jumps to closeblock, so Busy is still
                        ' cleared.
                        tmpAns = cmdQNM(CommType, "", "")
                        If Mid(tmpAns, 1, 5) = CharUsedForComm & "<QNM" Then
                            strTasto1 = CStr(CInt(Mid(tmpAns, 7, 3)))
                            strTasto2 = CStr(CInt(Mid(tmpAns, TAGSIZE, 3)))
                        Else
                            privGetSIMPhoneBook = "ERROR"
                            GoTo closeblock
                        End If

                        ' Element 0 holds the text before the first +CPBR: marker, so entries
                        ' start at 1. Each element has the form index,"number",type,"name", and
                        ' may be followed by further reply text after a line break.
                        For intIndexAch = 1 To UBound(achPhoneBook)

                            intPosNoDigit = 0
                            ' Cutting at the first CRLF drops any later lines of the reply from
                            ' the record, so only the entry's own fields are split below.
                            intPosNoDigit = InStr(achPhoneBook(intIndexAch), vbCrLf)
                            If intPosNoDigit > 0 Then
                                achPhoneBook(intIndexAch) = Mid(achPhoneBook(intIndexAch), 1, intPosNoDigit - 1)
                            End If

                            arrNameTel = Split(achPhoneBook(intIndexAch), ",")

                            'Name and cellphone is always
                            Ris = Mid(arrNameTel(1), 2, Len(arrNameTel(1)) - 2)

                            ' A name that contains commas is spread over fields 3 and above. Those
                            ' fields are joined back with commas before the surrounding quotes are
                            ' removed, so "Home, 2" comes out as Home, 2.
                            If UBound(arrNameTel) >= 4 Then
                                tmpTel = ""
                                For lngIndexTel = 3 To UBound(arrNameTel)
                                    arrNameTel(lngIndexTel) = Replace(arrNameTel(lngIndexTel), vbCrLf, "")
                                    If lngIndexTel = 3 Then
                                        tmpTel = tmpTel & arrNameTel(lngIndexTel)
                                    Else
                                        tmpTel = tmpTel & "," & arrNameTel(lngIndexTel)
                                    End If
                                Next
                                strValues = Mid(tmpTel, 2, Len(tmpTel) - 2)
                            Else
                                arrNameTel(3) = Replace(arrNameTel(3), vbCrLf, "")
                                strValues = Mid(arrNameTel(3), 2, Len(arrNameTel(3)) - 2)
                            End If
                            ' The index is kept untrimmed, so it may carry the space that follows
                            ' +CPBR:. The fast-key comparison below trims it, and so do the
                            ' callers in this class that reuse it.
                            Desc = arrNameTel(0)
                            Dim strFB As String
                            If Trim(Desc) = strTasto1 Then
                                strFB = "<01>"
                            ElseIf Trim(Desc) = strTasto2 Then
                                strFB = "<02>"
                            Else
                                strFB = ""
                            End If
                            ' Example: the record 5,"123",129,"Home" with strTasto1 equal to 5 is
                            ' appended as 123,Home, 5,<01>; to the result.
                            privGetSIMPhoneBook = privGetSIMPhoneBook & Ris & "," & strValues & "," & Desc & "," & strFB & ";"
                        Next intIndexAch
                    Else
                        privGetSIMPhoneBook = "ERROR"
                    End If
                Else
                    privGetSIMPhoneBook = "ERROR"
                End If
            Else
                privGetSIMPhoneBook = "ERROR"
            End If
closeblock:
            Busy = False
        Catch ex As Exception
            ' After an exception the function returns whatever text had been built before it.
            Busy = False
            If boolShowError Then
                MsgBox(ex.Message)
            End If
            Exit Function
        End Try
    End Function


    '******************************
    '       save SIM phone book
    '*****************************
    Private Function privEditSIMPhoneBookItem(ByVal strPos As String, ByVal strSIMNumber As String, ByVal strItemDescription As String, Optional ByVal intFastButton As Integer = 0, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean
        ' Overwrites the entry at strPos with a new number and name, then rewrites the fast-key
        ' pair. Returns True only when the phone echoes the CPBW command and the QNMW reply starts
        ' with QNMWOK.
        Dim tmpAns As String
        Dim strType As String
        tmpAns = ""
        strType = ""
        privEditSIMPhoneBookItem = False

        Try
            If CommType = "TCPIP" Then Exit Function
            If Busy = True Then Exit Function
            Busy = True
            ' The type is 145 for a number containing '+' (international format) and 129 for any
            ' other number, the type-of-address values taken by AT+CPBW.
            If InStr(strSIMNumber, "+") > 0 Then strType = "145" Else strType = "129"
            ' An intFastButton of 1 or 2 assigns this position to that key. Any other value
            ' assigns no key. A stored 255 is treated as no key and becomes 0.
            If intFastButton = 1 Then
                strTasto1 = Trim(strPos)
            ElseIf intFastButton = 2 Then
                strTasto2 = Trim(strPos)
            End If
            If strTasto1 = "255" Then strTasto1 = "0"
            If strTasto2 = "255" Then strTasto2 = "0"
            ' Both keys can't point at the same position: when they collide, the key not being
            ' assigned is cleared. For example, assigning button 1 to 7 while key 2 is 7 sets key
            ' 2 to 0.
            If strTasto1 = strTasto2 And intFastButton = 1 Then
                strTasto2 = "0"
            ElseIf strTasto1 = strTasto2 And intFastButton = 2 Then
                strTasto1 = "0"
            End If
            ' Editing without a fast button removes any key that pointed at this position.
            If strTasto1 = Trim(strPos) And intFastButton <> 1 And intFastButton <> 2 Then
                strTasto1 = "0"
            End If
            If strTasto2 = Trim(strPos) And intFastButton <> 1 And intFastButton <> 2 Then
                strTasto2 = "0"
            End If
            If CommType = "TCPIP" Then
                tmpAns = cmdPHN_Cmd("AT+CPBW=" & strPos & "," & strSIMNumber & "," & strType & "," & Chr(34) & strItemDescription & Chr(34), CommType, TAGSIZE, 1, DeviceDestination, DeviceSource)
                If Mid(tmpAns, 1, 14) = CharUsedForComm & "=PHN-AT+CPBW=" Then    'response from phone
                    tmpAns = cmdQNMW(VB.Right("000" & strTasto1, 3), VB.Right("000" & strTasto2, 3), CommType, DeviceDestination, DeviceSource)
                    If Mid(tmpAns, 1, 6) = "QNMWOK" Then
                        privEditSIMPhoneBookItem = True
                    End If
                End If
            Else
                tmpAns = cmdPHN_Cmd("AT+CPBW=" & strPos & "," & strSIMNumber & "," & strType & "," & Chr(34) & strItemDescription & Chr(34), CommType, TAGSIZE, 1, "", "")
                If Mid(tmpAns, 1, 14) = CharUsedForComm & "=PHN-AT+CPBW=" Then    'response from phone
                    ' Keys are sent as three digits, so 7 goes out as 007 and 0 as 000.
                    tmpAns = cmdQNMW(VB.Right("000" & strTasto1, 3), VB.Right("000" & strTasto2, 3), CommType, "", "")
                    If Mid(tmpAns, 1, 6) = "QNMWOK" Then
                        privEditSIMPhoneBookItem = True
                    End If
                End If
            End If
            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError Then
                MsgBox(ex.Message)
            End If
            Exit Function
        End Try
    End Function



    '****************************
    '       Add to phone book in SIM
    '****************************

    Private Function privAddSIMPhoneBookItem(ByVal strSIMNumber As String, ByVal strItemDescription As String, Optional ByVal intFastButton As Integer = 0, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean
        ' Writes a new entry without an index. When a fast button is requested, it then looks up
        ' the index the phone used and stores that index in the key. Returns False for an empty
        ' number, over TCPIP, or while Busy is set.
        Dim tmpAns As String
        Dim strType As String
        Dim strKey As String
        Dim strNum As String
        Dim strTarg As String
        Dim strDesc As String
        Dim strSrtLine() As String
        Dim strTok() As String
        Dim strPhoneBook As String
        Dim lngPosTarg As Integer

        tmpAns = ""
        strType = ""
        strKey = ""
        strNum = ""
        strTarg = ""
        privAddSIMPhoneBookItem = False
        Try
            If CommType = "TCPIP" Then Exit Function

            If strSIMNumber = "" Then Exit Function
            If Busy = True Then Exit Function
            Busy = True


            If InStr(strSIMNumber, "+") > 0 Then strType = "145" Else strType = "129"

            ' strKey is empty, so a requested fast key is first set to empty. It goes out as 000
            ' until the lookup below fills in the real index.
            If intFastButton = 1 Then
                strTasto1 = Trim(strKey)
            ElseIf intFastButton = 2 Then
                strTasto2 = Trim(strKey)
            End If
            If strTasto1 = "255" Then strTasto1 = "0"
            If strTasto2 = "255" Then strTasto2 = "0"
            If strTasto1 = strTasto2 And intFastButton = 1 Then
                strTasto2 = "0"
            ElseIf strTasto1 = strTasto2 And intFastButton = 2 Then
                strTasto1 = "0"
            End If
            If strTasto1 = Trim(strKey) And intFastButton <> 1 And intFastButton <> 2 Then
                strTasto1 = "0"
            End If
            If strTasto2 = Trim(strKey) And intFastButton <> 1 And intFastButton <> 2 Then
                strTasto2 = "0"
            End If
            If CommType = "TCPIP" Then
                tmpAns = cmdPHN_Cmd("AT+CPBW=" & strKey & "," & strSIMNumber & "," & strType & "," & Chr(34) & strItemDescription & Chr(34), CommType, TAGSIZE, 1, DeviceDestination, DeviceSource)
                If Mid(tmpAns, 1, 14) = CharUsedForComm & "=PHN-AT+CPBW=" Then    'response from phone
                    tmpAns = cmdQNMW(VB.Right("000" & strTasto1, 3), VB.Right("000" & strTasto2, 3), CommType, DeviceDestination, DeviceSource)
                    If Mid(tmpAns, 1, 6) = "QNMWOK" Then
                        privAddSIMPhoneBookItem = True
                    End If
                End If
                If intFastButton = 1 Then
                    strTarg = "1"
                ElseIf intFastButton = 2 Then
                    strTarg = "2"
                Else
                    strTarg = ""
                End If
                strNum = strSIMNumber
                strDesc = strItemDescription
                If strTarg <> "" Then
                    privAddSIMPhoneBookItem = False
                    Busy = False
                    'retrieve actual key number of added entry
                    strPhoneBook = privGetSIMPhoneBook(DeviceDestination, DeviceSource)
                    Busy = True
                    If strPhoneBook <> "ERROR" And Len(strPhoneBook) > 0 Then
                        strSrtLine = Split(strPhoneBook, ";")
                        For lngPosTarg = 0 To UBound(strSrtLine) - 1
                            strTok = Split(strSrtLine(lngPosTarg), ",")
                            If strTok(0) = strNum And String.Join(",", strTok, 1, UBound(strTok) - 2) = strDesc Then
                                System.Windows.Forms.Application.DoEvents()
                                If strTarg = "1" Then
                                    strTasto1 = Trim(strTok(UBound(strTok) - 1))
                                ElseIf strTarg = "2" Then
                                    strTasto2 = Trim(strTok(UBound(strTok) - 1))
                                End If
                                tmpAns = cmdQNMW(VB.Right("000" & strTasto1, 3), VB.Right("000" & strTasto2, 3), CommType, DeviceDestination, DeviceSource)
                                If Mid(tmpAns, 1, 6) = "QNMWOK" Then
                                    privAddSIMPhoneBookItem = True
                                End If
                            End If
                        Next
                    End If
                End If
            Else
                ' AT+CPBW with an empty index leaves the choice of location to the phone, which is
                ' why the index has to be read back afterwards.
                tmpAns = cmdPHN_Cmd("AT+CPBW=" & strKey & "," & strSIMNumber & "," & strType & "," & Chr(34) & strItemDescription & Chr(34), CommType, TAGSIZE, 1, "", "")
                If Mid(tmpAns, 1, 14) = CharUsedForComm & "=PHN-AT+CPBW=" Then    'response from phone
                    tmpAns = cmdQNMW(VB.Right("000" & strTasto1, 3), VB.Right("000" & strTasto2, 3), CommType, "", "")
                    If Mid(tmpAns, 1, 6) = "QNMWOK" Then
                        privAddSIMPhoneBookItem = True
                    End If
                End If

                If intFastButton = 1 Then
                    strTarg = "1"
                ElseIf intFastButton = 2 Then
                    strTarg = "2"
                Else
                    strTarg = ""
                End If
                strNum = strSIMNumber
                strDesc = strItemDescription
                If strTarg <> "" Then
                    ' The result is reset so that success depends on the second QNMW write. Busy
                    ' is cleared first because privGetSIMPhoneBook returns nothing while Busy is
                    ' set, and it is set again once the read returns.
                    privAddSIMPhoneBookItem = False
                    Busy = False
                    'retrieve actual key number of added entry
                    strPhoneBook = privGetSIMPhoneBook("", "")
                    Busy = True
                    If strPhoneBook <> "ERROR" And Len(strPhoneBook) > 0 Then
                        strSrtLine = Split(strPhoneBook, ";")
                        ' Splitting on ';' leaves an empty element after the final separator, so
                        ' the loop stops one element early.
                        For lngPosTarg = 0 To UBound(strSrtLine) - 1
                            strTok = Split(strSrtLine(lngPosTarg), ",")
                            ' Records are matched on number and name; a name holding commas spans
                            ' several fields, which are joined again. If several entries match,
                            ' each rewrites the key, and the last one wins.
                            If strTok(0) = strNum And String.Join(",", strTok, 1, UBound(strTok) - 2) = strDesc Then
                                System.Windows.Forms.Application.DoEvents()
                                If strTarg = "1" Then
                                    ' In the record layout number,name,index,flag the field
                                    ' before the flag is the entry index.
                                    strTasto1 = Trim(strTok(UBound(strTok) - 1))
                                ElseIf strTarg = "2" Then
                                    strTasto2 = Trim(strTok(UBound(strTok) - 1))
                                End If
                                ' The second write sends the found index together with the other
                                ' key. For example, index " 12" is trimmed to 12 and goes out as
                                ' 012.
                                tmpAns = cmdQNMW(VB.Right("000" & strTasto1, 3), VB.Right("000" & strTasto2, 3), CommType, "", "")
                                If Mid(tmpAns, 1, 6) = "QNMWOK" Then
                                    privAddSIMPhoneBookItem = True
                                End If
                            End If
                        Next
                    End If
                End If
            End If

            ' Busy is cleared on the normal path whether or not the writes succeeded.
            Busy = False
        Catch ex As Exception
            Busy = False
            If boolShowError Then
                MsgBox(ex.Message)
            End If
            Exit Function
        End Try
    End Function

    Private Function privDeleteReadings(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean

        ' Sends the erase-readings command through cmdLTRDel and returns True when the reply
        ' starts with LTRERASED. Unlike the phone-book routines, it also runs over TCPIP, and only
        ' in that case passes the device destination and source.
        Dim tmpAns As String
        Dim answer As String
        tmpAns = ""
        answer = ""
        privDeleteReadings = False

        Try
            If Busy = True Then Exit Function
            Busy = True

            If CommType = "TCPIP" Then
                tmpAns = cmdLTRDel(CommType, DeviceDestination, DeviceSource)
                If Mid(tmpAns, 1, 9) = "LTRERASED" Then privDeleteReadings = True
            Else
                tmpAns = cmdLTRDel(CommType, "", "")
                If Mid(tmpAns, 1, 9) = "LTRERASED" Then privDeleteReadings = True
            End If

            Busy = False

        Catch ex As Exception
            Busy = False
            If boolShowError Then
                MsgBox(ex.Message)
            End If
            Exit Function
        End Try
    End Function

    Private Function privDeleteSIMPhoneBookItem(ByVal strPos As String, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean
        ' AT+CPBW with only an index and no number erases that entry. A True result means only
        ' that the phone echoed the command.
        Dim tmpAns As String
        Dim answer As String
        tmpAns = ""
        answer = ""
        privDeleteSIMPhoneBookItem = False
        Try
            If CommType = "TCPIP" Then Exit Function

            If Busy = True Then Exit Function
            Busy = True
            If CommType = "TCPIP" Then
                tmpAns = cmdPHN_Cmd("AT+CPBW=" & strPos, CommType, TAGSIZE, 1, DeviceDestination, DeviceSource)

            Else
                tmpAns = cmdPHN_Cmd("AT+CPBW=" & strPos, CommType, TAGSIZE, 1, "", "")

            End If
            If Mid(tmpAns, 1, 14) = CharUsedForComm & "=PHN-AT+CPBW=" Then
                privDeleteSIMPhoneBookItem = True
            End If

            Busy = False

        Catch ex As Exception
            ' Busy is released on failure too, so later calls are not locked out.
            Busy = False
            If boolShowError Then
                MsgBox(ex.Message)
            End If
            Exit Function
        End Try
    End Function

#End Region

End Class
