' Sends single text commands to a device, either over the serial link or wrapped for TCP/IP, and
' turns each reply into a short status string or into records in shared arrays. Every command
' follows the same order: clear TxMessage, build the frame from CharUsedForComm plus a command
' code, call WriteSerial, wait in ReadSerial for a terminator, parse RxMessage, then clear
' RxMessage. When CallingFormName is "TCPIP" the frame is wrapped in "C*SNG" plus the destination
' and "*!", and a worker thread running ricevi is started while the caller pumps Windows messages
' until RxON turns False. Downloads (DRZ, BKP) leave their records in matrPosGPS or matrStr, and
' the return value only signals success. Commands share TxMessage, RxMessage and RxON, so only one
' may run at a time.
Option Strict Off
Option Explicit On


Imports System.IO.Ports
Imports System.Threading

Partial Public Class NaNoProtocol
    Implements _NaNoProtocol

#Region "Routines"
#Region "Eseguite in Thread"

#End Region
#Region "Chiamate esternamente"


#End Region
#Region "Jobs"



#End Region

#Region "Comandi"


    ''' <summary>
    ''' Writes an NTG value and reports "NTGWOK" when the device echoes an empty NTG
    ''' acknowledgement, otherwise "NTGWKO"; a failed read or a runtime error returns the empty
    ''' string already stored in the function name.
    ''' </summary>
    Private Function cmdNTGW(strTag As String, Optional CallingFormName As String = "", Optional DeviceDestination As String = "", Optional DeviceSource As String = "") As String
        On Error GoTo errH

        Dim strRx As String
        Dim strReturn As String

        ' "TCPIP" is the only caller name that switches to the routed frame; every other value,
        ' including the empty default, uses the plain serial form.
        If CallingFormName = "TCPIP" Then
            TxMessage = ""
            cmdNTGW = ""
            ' With DeviceDestination "05" and strTag "X" the frame is "C*SNG05" & CharUsedForComm
            ' & ">NTGX*!"; the trailing "*!" closes the routed frame, while the serial branch
            ' sends no terminator.
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">NTG" & strTag & "*!"

            ' RxON is raised before the write and before the receiver starts, so the wait loop
            ' below cannot see a False value left over from an earlier command.
            RxON = True
            WriteSerial(CallingFormName)
            Dim NewThread As Thread
            NewThread = New Thread(New ParameterizedThreadStart(AddressOf ricevi))
            NewThread.Start("*!" & vbCrLf)
            ' The loop checks every 200 ms and calls DoEvents so the form keeps responding; it
            ' ends only when RxON becomes False, which this method never does itself, so it has no
            ' timeout of its own.
            While RxON
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(200)
            End While

            ' ReadSerial is still consulted after the receiver thread; on False the function exits
            ' with "" and RxMessage is left uncleared.
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function

            strRx = RxMessage
            ' The routed reply is searched anywhere in RxMessage, not only at its start, and must
            ' carry the same destination that was addressed.
            If InStr(strRx, "C*SNG" & DeviceDestination & "NTG:" & ">*!") > 0 Then
                strReturn = "NTGWOK"
            Else
                strReturn = "NTGWKO"
            End If

            RxMessage = ""
            Return strReturn
        Else
            TxMessage = ""
            cmdNTGW = ""
            TxMessage = CharUsedForComm & ">NTG" & strTag

            WriteSerial(CallingFormName)


            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function

            strRx = RxMessage
            ' Exactly nine characters are compared: "NTG:>*!" is seven plus two for vbCrLf, so any
            ' data between ">" and "*!" makes the write count as failed.
            If Mid(strRx, 1, 9) = "NTG:>*!" & vbCrLf Then
                strReturn = "NTGWOK"
            Else
                strReturn = "NTGWKO"
            End If

            RxMessage = ""
            Return strReturn
        End If
errH:   ' TimeOut o ErrorHandler
        Exit Function
    End Function
    ''' <summary>
    ''' Asks the device to erase its DRZ store and returns "DRZERASED" when the reply mentions
    ''' deletion, otherwise "". It has no error handler, so runtime errors reach the caller.
    ''' </summary>
    Private Function cmdDRZDel(Optional CallingFormName As String = "") As String

        Dim intInizio As Integer
        Dim intFine As Integer
        Dim strData As String
        Dim strReturn As String

        TxMessage = ""
        cmdDRZDel = ""
        TxMessage = CharUsedForComm & "=DRZ"

        WriteSerial(CallingFormName)

        Dim strRx As String
        ' Reading stops on the text "Reading deleted" rather than the usual "*!" terminator.
        If ReadSerial(False, CallingFormName, 0, "Reading deleted") = False Then Exit Function
        strRx = RxMessage


        If Mid(strRx, 1, 4) = "DRZ:" Then
            intInizio = InStr(strRx, ":")
            ' intFine only confirms that a line break follows the colon; the reply is not cut at
            ' that point.
            intFine = InStr(intInizio + 2, strRx, vbCrLf)
            If intFine > 0 Then
                strData = Mid(strRx, intInizio + 2)
                ' The test is case-insensitive because the whole reply is upper-cased before
                ' searching for "DELETED".
                If InStr(UCase(strRx), "DELETED") > 0 Then
                    strReturn = "DRZERASED"
                Else
                    strReturn = ""
                End If
            Else
                strReturn = ""
            End If
        Else
            strReturn = ""
        End If


        RxMessage = ""
        Return strReturn


    End Function
    ''' <summary>
    ''' Serial-only form of the DRZ download; it matches the non-TCPIP branch of cmdDRZ line for
    ''' line.
    ''' </summary>
    Private Function cmdDRZOLD(NumToFind As Integer, Optional NoMoreWait As Boolean = False, Optional CallingFormName As String = "") As String


        Dim intInizio As Integer
        Dim strData As String
        Dim strAns As String

        ' matrPosGPS is reset to one empty entry before sending, so a failed read or a reply that
        ' does not start with "DRZ:" leaves exactly that single empty entry.
        ReDim matrPosGPS(0)
        matrPosGPS(0) = ""

        TxMessage = ""
        cmdDRZOLD = ""
        ' The record number is always three digits: 7 becomes "007", and 1234 becomes "234"
        ' because only the rightmost three characters are kept.
        TxMessage = CharUsedForComm & "<DRZ" & Right("000" & NumToFind, 3)

        WriteSerial(CallingFormName)

        ' NoMoreWait only changes the first ReadSerial argument, which is True unless the caller
        ' sets NoMoreWait.
        If NoMoreWait Then
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function
        Else
            If ReadSerial(True, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function
        End If

        Dim strRx As String

        strRx = RxMessage

        strAns = " GPS Positions: " & vbCrLf
        If Mid(strRx, 1, 4) = "DRZ:" Then
            ' For a reply "DRZ:>A..." the colon is at 4 and data starts at 6, skipping both the
            ' colon and the character after it.
            intInizio = InStr(strRx, ":")
            strData = Mid(strRx, intInizio + 2)

            ' Positions
            matrPosGPS = Split(strData, vbCrLf & ">")
            ' The last piece loses its final seven characters; if it is shorter than seven, Mid
            ' raises an error, and with no handler here the error reaches the caller.
            matrPosGPS(UBound(matrPosGPS)) = Mid(matrPosGPS(UBound(matrPosGPS)), 1, Len(matrPosGPS(UBound(matrPosGPS))) - 7)

            strAns = "DRZDWNOK"
        Else
            strAns = ""
        End If
        RxMessage = ""
        Return strAns
    End Function
    ''' <summary>
    ''' Downloads the DRZ positions for record NumToFind into matrPosGPS, one position per element,
    ''' and returns "DRZDWNOK" on a recognised reply or "" otherwise. The routed and serial branches
    ''' build, split and trim the reply differently.
    ''' </summary>
    Private Function cmdDRZ(NumToFind As Integer, Optional NoMoreWait As Boolean = False, Optional CallingFormName As String = "", Optional DeviceDestination As String = "", Optional DeviceSource As String = "") As String


        Dim intInizio As Integer
        Dim strData As String
        Dim strAns As String

        If CallingFormName = "TCPIP" Then
            ' As in the serial branch, the array is emptied first so stale positions never survive
            ' a failed download.
            ReDim matrPosGPS(0)
            matrPosGPS(0) = ""

            TxMessage = ""
            cmdDRZ = ""
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<DRZ" & Right("000" & NumToFind, 3) & "*!"

            RxON = True
            WriteSerial(CallingFormName)
            Dim NewThread As Thread
            NewThread = New Thread(New ParameterizedThreadStart(AddressOf ricevi))
            NewThread.Start("*!" & vbCrLf)
            While RxON
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(200)
            End While

            If NoMoreWait Then
                If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function
            Else
                If ReadSerial(True, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function
            End If

            Dim strRx As String

            strRx = RxMessage

            strAns = " GPS Positions: " & vbCrLf
            ' In the routed reply the first colon follows "C*SNG" plus the destination and "DRZ",
            ' so the same InStr(":") logic still finds the start of the data as long as the
            ' destination itself has no colon.
            If InStr(strRx, "C*SNG" & DeviceDestination & "DRZ:") > 0 Then
                intInizio = InStr(strRx, ":")
                strData = Mid(strRx, intInizio + 2)

                ' Positions
                matrPosGPS = Split(strData, ">")
                ' The routed branch splits on ">" alone and trims five characters from the last
                ' piece, whereas the serial branch splits on vbCrLf & ">" and trims seven.
                matrPosGPS(UBound(matrPosGPS)) = Mid(matrPosGPS(UBound(matrPosGPS)), 1, Len(matrPosGPS(UBound(matrPosGPS))) - 5)

                strAns = "DRZDWNOK"
            Else
                strAns = ""
            End If
            RxMessage = ""
            Return strAns
        Else
            ReDim matrPosGPS(0)
            matrPosGPS(0) = ""

            TxMessage = ""
            cmdDRZ = ""
            TxMessage = CharUsedForComm & "<DRZ" & Right("000" & NumToFind, 3)

            WriteSerial(CallingFormName)

            If NoMoreWait Then
                If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function
            Else
                If ReadSerial(True, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function
            End If

            Dim strRx As String

            strRx = RxMessage

            strAns = " GPS Positions: " & vbCrLf

            If Mid(strRx, 1, 4) = "DRZ:" Then
                intInizio = InStr(strRx, ":")
                strData = Mid(strRx, intInizio + 2)

                ' Positions
                matrPosGPS = Split(strData, vbCrLf & ">")
                ' Each element is one position line without its leading ">"; the trim removes the
                ' terminator text from the last one.
                matrPosGPS(UBound(matrPosGPS)) = Mid(matrPosGPS(UBound(matrPosGPS)), 1, Len(matrPosGPS(UBound(matrPosGPS))) - 7)

                strAns = "DRZDWNOK"
            Else
                strAns = ""
            End If
            RxMessage = ""
            Return strAns
        End If
    End Function
    ''' <summary>
    ''' Serial-only LGM read, matching the non-TCPIP branch of cmdLGM.
    ''' </summary>
    Private Function cmdLGMOLD(Optional CallingFormName As String = "") As String
        On Error GoTo errH

        Dim intInizio As Integer
        Dim intFine As Integer
        Dim strData As String, strReturn As String

        TxMessage = ""
        cmdLGMOLD = ""
        TxMessage = CharUsedForComm & "<LGM"

        WriteSerial(CallingFormName)

        ' The third ReadSerial argument is 2 here, the same default that cmdJE uses as its
        ' timeout, while most other commands pass 0.
        If ReadSerial(False, CallingFormName, 2, "*!" & vbCrLf) = False Then Exit Function
        Dim strRx As String = RxMessage
        If Mid(strRx, 1, 4) = "LGM:" Then
            intInizio = InStr(strRx, ":")
            intFine = InStr(intInizio + 1, strRx, vbCrLf)
            If intFine > 0 Then
                ' Everything after the colon is kept, including the trailing "*!" and line break,
                ' so callers receive "LGM," followed by the raw remainder.
                strData = Mid(strRx, intInizio + 1)
                strReturn = "LGM," & strData
            Else
                strReturn = ""
            End If
        Else
            strReturn = ""
        End If

        RxMessage = ""
        Return strReturn
errH:   ' TimeOut o ErrorHandler
        Exit Function
    End Function
    ''' <summary>
    ''' Reads the LGM value and returns it as "LGM," plus the data, or "" when the reply is missing,
    ''' unrecognised or a runtime error jumps to errH.
    ''' </summary>
    Private Function cmdLGM(Optional CallingFormName As String = "", Optional DeviceDestination As String = "", Optional DeviceSource As String = "") As String
        On Error GoTo errH
        Dim intInizio As Integer
        Dim intFine As Integer
        Dim strData As String, strReturn As String
        If CallingFormName = "TCPIP" Then

            TxMessage = ""
            cmdLGM = ""
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<LGM*!"

            RxON = True
            WriteSerial(CallingFormName)
            Dim NewThread As Thread
            NewThread = New Thread(New ParameterizedThreadStart(AddressOf ricevi))
            NewThread.Start("*!" & vbCrLf)
            While RxON
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(200)
            End While

            If ReadSerial(False, CallingFormName, 2, "*!" & vbCrLf) = False Then Exit Function
            Dim strRx As String = RxMessage
            If InStr(strRx, "C*SNG" & DeviceDestination & "LGM:") > 0 Then
                intInizio = InStr(strRx, ":")
                ' The routed reply is cut at "*!" rather than at a line break.
                intFine = InStr(intInizio + 1, strRx, "*!")
                If intFine > 0 Then
                    ' For "C*SNG05LGM:abc*!" the colon is at 11 and "*!" at 15, so 15-11-2 = 2
                    ' characters from 12 give "ab". When "*!" directly follows the colon the
                    ' length is negative, Mid raises, and errH returns "".
                    strData = Mid(strRx, intInizio + 1, intFine - intInizio - 2)
                    strReturn = "LGM," & strData
                Else
                    strReturn = ""
                End If
            Else
                strReturn = ""
            End If

            RxMessage = ""
            Return strReturn
        Else

            TxMessage = ""
            cmdLGM = ""
            TxMessage = CharUsedForComm & "<LGM"

            WriteSerial(CallingFormName)

            If ReadSerial(False, CallingFormName, 2, "*!" & vbCrLf) = False Then Exit Function
            Dim strRx As String = RxMessage
            If Mid(strRx, 1, 4) = "LGM:" Then
                intInizio = InStr(strRx, ":")
                intFine = InStr(intInizio + 1, strRx, vbCrLf)
                If intFine > 0 Then
                    ' Unlike the routed branch, the serial branch keeps the whole remainder after
                    ' the colon, terminator included.
                    strData = Mid(strRx, intInizio + 1)
                    strReturn = "LGM," & strData
                Else
                    strReturn = ""
                End If
            Else
                strReturn = ""
            End If

            RxMessage = ""
            Return strReturn
        End If
errH:   ' TimeOut o ErrorHandler
        Exit Function
    End Function
    ''' <summary>
    ''' Serial-only LGM write, matching the non-TCPIP branch of cmdLGMW.
    ''' </summary>
    Private Function cmdLGMWOLD(strData As String, Optional CallingFormName As String = "") As String
        On Error GoTo errH
        Dim strReturn As String

        TxMessage = ""
        cmdLGMWOLD = ""
        TxMessage = CharUsedForComm & ">LGM" & strData

        WriteSerial(CallingFormName)

        If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function
        Dim strRx As String = RxMessage
        ' The same nine-character acknowledgement test as NTG: "LGM:>*!" plus vbCrLf.
        If Mid(strRx, 1, 9) = "LGM:>*!" & vbCrLf Then
            strReturn = "LGMWOK"
        Else
            strReturn = "LGMWKO"
        End If

        RxMessage = ""
        Return strReturn
errH:   ' TimeOut o ErrorHandler
        Exit Function
    End Function
    ''' <summary>
    ''' Sends strData as the new LGM value and returns "LGMWOK" or "LGMWKO" from the echo; a failed
    ''' read or error yields "".
    ''' </summary>
    Private Function cmdLGMW(strData As String, Optional CallingFormName As String = "", Optional DeviceDestination As String = "", Optional DeviceSource As String = "") As String
        On Error GoTo errH
        Dim strReturn As String
        If CallingFormName = "TCPIP" Then

            TxMessage = ""
            cmdLGMW = ""
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">LGM" & strData & "*!"

            RxON = True
            WriteSerial(CallingFormName)
            Dim NewThread As Thread
            NewThread = New Thread(New ParameterizedThreadStart(AddressOf ricevi))
            NewThread.Start("*!" & vbCrLf)
            While RxON
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(200)
            End While

            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function
            Dim strRx As String = RxMessage
            ' Success requires the routed acknowledgement with the addressed destination and
            ' nothing between ">" and "*!".
            If InStr(strRx, "C*SNG" & DeviceDestination & "LGM:>*!") > 0 Then
                strReturn = "LGMWOK"
            Else
                strReturn = "LGMWKO"
            End If

            RxMessage = ""
            Return strReturn
        Else

            TxMessage = ""
            cmdLGMW = ""
            TxMessage = CharUsedForComm & ">LGM" & strData

            WriteSerial(CallingFormName)

            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function
            Dim strRx As String = RxMessage
            If Mid(strRx, 1, 9) = "LGM:>*!" & vbCrLf Then
                strReturn = "LGMWOK"
            Else
                strReturn = "LGMWKO"
            End If

            RxMessage = ""
            Return strReturn
        End If
errH:   ' TimeOut o ErrorHandler
        Exit Function
    End Function
    ''' <summary>
    ''' Sends a JE query with a two-digit parameter and returns "JE" plus that parameter, a comma
    ''' and the trimmed text between the first colon and the next line break; any failure returns
    ''' "".
    ''' </summary>
    Private Function cmdJE(strParam As String, Optional CallingFormName As String = "", Optional NewTimeout As Integer = 0) As String
        On Error GoTo errH
        Dim intInizio As Integer
        Dim intFine As Integer
        Dim strData As String, strReturn As String
        Dim strBuf As String
        Dim intTimeOut As Integer

        ' A zero NewTimeout, the default, means the value 2 is passed to ReadSerial.
        If NewTimeout <> 0 Then
            intTimeOut = NewTimeout
        Else
            intTimeOut = 2
        End If

        TxMessage = ""
        cmdJE = ""
        ' The parameter is left-padded to two characters: "5" becomes "05", and "123" becomes
        ' "23".
        TxMessage = CharUsedForComm & "=JE" & Right("00" & strParam, 2)

        WriteSerial(CallingFormName)
        ' The expected marker serves both as the ReadSerial stop text and as the presence test
        ' below; only 02, 05 and 09 have markers.
        If Right("00" & strParam, 2) = "02" Then
            strBuf = "Codice Tasto: "
        ElseIf Right("00" & strParam, 2) = "05" Then
            strBuf = "Orario:"
        ElseIf Right("00" & strParam, 2) = "09" Then
            strBuf = "JE09"
        Else
            ' With an empty marker, InStr returns 1 for any non-empty reply, so other parameters
            ' are accepted whenever something was received.
            strBuf = ""
        End If
        If ReadSerial(False, CallingFormName, intTimeOut, strBuf) = False Then Exit Function
        Dim strRx As String = RxMessage
        If InStr(strRx, strBuf) > 0 Then
            intInizio = InStr(strRx, ":")
            intFine = InStr(intInizio + 2, strRx, vbCrLf)
            If intFine > 0 Then
                ' For "Codice Tasto: 15" + vbCrLf the colon is at 13 and the break at 17, so Mid
                ' takes three characters " 15" and Trim gives "15", returned as "JE02,15". Only
                ' the first colon counts, so later colons stay in the data.
                strData = Trim(Mid(strRx, intInizio + 1, intFine - intInizio - 1))
                strReturn = "JE" & Right("00" & strParam, 2) & "," & strData
            Else
                strReturn = ""
            End If
        Else
            strReturn = ""
        End If

        RxMessage = ""
        Return strReturn
errH:   ' TimeOut o ErrorHandler
        Exit Function
    End Function
    ''' <summary>
    ''' Older serial BKP download that also strips each record. It uses no error handler until the
    ''' loop, so earlier errors reach the caller.
    ''' </summary>
    Private Function cmdBKPOLD(Optional NoMoreWait As Boolean = False, Optional CallingFormName As String = "") As String

        Dim intInizio As Integer
        Dim strData As String
        Dim strAns As String

        ReDim matrStr(0)
        matrStr(0) = ""

        TxMessage = ""
        cmdBKPOLD = ""
        TxMessage = CharUsedForComm & "<BKP"

        WriteSerial(CallingFormName)

        If NoMoreWait Then
            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function
        Else
            If ReadSerial(True, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function
        End If

        Dim strRx As String

        strRx = RxMessage

        strAns = " Backup: " & vbCrLf
        If Mid(strRx, 1, 4) = "BKP:" Then
            intInizio = InStr(strRx, ":")
            strData = Mid(strRx, intInizio + 2)

            matrStr = Split(strData, vbCrLf & ">")
            ' The final seven characters, the terminator area of the reply, are removed from the
            ' last record before per-record cleanup.
            matrStr(UBound(matrStr)) = Mid(matrStr(UBound(matrStr)), 1, Len(matrStr(UBound(matrStr))) - 7)
            For I As Int64 = 0 To UBound(matrStr)
                ' Each record loses its first four characters and then its last five.
                matrStr(I) = Mid(matrStr(I), 5)
                ' From here on errors are skipped for the rest of the function, so a record
                ' shorter than five characters after the first cut keeps that shortened value
                ' instead of aborting the download.
                On Error Resume Next
                matrStr(I) = Mid(matrStr(I), 1, Len(matrStr(I)) - 5)
            Next

            strAns = "BKPDWNOK"
        Else
            strAns = ""
        End If
        RxMessage = ""
        Return strAns
    End Function
    ''' <summary>
    ''' Downloads backup records into matrStr and returns "BKPDWNOK" on a recognised reply or "";
    ''' unlike cmdBKPOLD, records are not trimmed individually.
    ''' </summary>
    Private Function cmdBKP(Optional NoMoreWait As Boolean = False, Optional CallingFormName As String = "", Optional DeviceDestination As String = "", Optional DeviceSource As String = "") As String


        Dim intInizio As Integer
        Dim strData As String
        Dim strAns As String

        If CallingFormName = "TCPIP" Then
            ReDim matrStr(0)
            matrStr(0) = ""

            TxMessage = ""
            cmdBKP = ""
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<BKP" & "*!"

            RxON = True
            WriteSerial(CallingFormName)
            Dim NewThread As Thread
            NewThread = New Thread(New ParameterizedThreadStart(AddressOf ricevi))
            NewThread.Start("*!" & vbCrLf)
            While RxON
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(200)
            End While

            If NoMoreWait Then
                If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function
            Else
                If ReadSerial(True, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function
            End If

            Dim strRx As String

            strRx = RxMessage

            strAns = " Backup: " & vbCrLf
            If InStr(strRx, "C*SNG" & DeviceDestination & "BKP:") > 0 Then
                intInizio = InStr(strRx, ":")
                strData = Mid(strRx, intInizio + 2)

                ' Both branches split on vbCrLf & ">" and trim seven characters from the last
                ' record, unlike the routed DRZ branch.
                matrStr = Split(strData, vbCrLf & ">")
                matrStr(UBound(matrStr)) = Mid(matrStr(UBound(matrStr)), 1, Len(matrStr(UBound(matrStr))) - 7)

                strAns = "BKPDWNOK"
            Else
                strAns = ""
            End If
            RxMessage = ""
            Return strAns
        Else
            ReDim matrStr(0)
            matrStr(0) = ""

            TxMessage = ""
            cmdBKP = ""
            TxMessage = CharUsedForComm & "<BKP"

            WriteSerial(CallingFormName)

            If NoMoreWait Then
                If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function
            Else
                If ReadSerial(True, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function
            End If

            Dim strRx As String

            strRx = RxMessage

            strAns = " Backup: " & vbCrLf

            If Mid(strRx, 1, 4) = "BKP:" Then
                intInizio = InStr(strRx, ":")
                strData = Mid(strRx, intInizio + 2)

                matrStr = Split(strData, vbCrLf & ">")
                matrStr(UBound(matrStr)) = Mid(matrStr(UBound(matrStr)), 1, Len(matrStr(UBound(matrStr))) - 7)

                strAns = "BKPDWNOK"
            Else
                strAns = ""
            End If
            RxMessage = ""
            Return strAns
        End If
    End Function
    ''' <summary>
    ''' Sends strBkpID as a BKP write and returns "BKPWOK" only on the exact nine-character
    ''' acknowledgement "BKP:&gt;*!" plus vbCrLf, otherwise "BKPWKO"; a failed read or error gives
    ''' "".
    ''' </summary>
    Private Function cmdBKPW(strBkpID As String, Optional CallingFormName As String = "") As String
        On Error GoTo errH

        Dim strReturn As String

        TxMessage = ""
        cmdBKPW = ""
        TxMessage = CharUsedForComm & ">BKP" & strBkpID

        WriteSerial(CallingFormName)

        If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function
        Dim strRx As String = RxMessage
        If Mid(strRx, 1, 9) = "BKP:>*!" & vbCrLf Then
            strReturn = "BKPWOK"
        Else
            strReturn = "BKPWKO"
        End If

        RxMessage = ""
        Return strReturn
errH:   ' TimeOut o ErrorHandler
        Exit Function
    End Function
    ''' <summary>
    ''' Asks the device to erase the backup store and returns "BKPERASED" when the reply contains
    ''' "=*!", otherwise "". It has no error handler.
    ''' </summary>
    Private Function cmdBKPDel(Optional CallingFormName As String = "") As String

        Dim intInizio As Integer
        Dim intFine As Integer
        Dim strData As String
        Dim strReturn As String

        TxMessage = ""
        cmdBKPDel = ""
        TxMessage = CharUsedForComm & "=BKP"

        WriteSerial(CallingFormName)

        If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function
        Dim strRx As String = RxMessage

        If Mid(strRx, 1, 4) = "BKP:" Then
            intInizio = InStr(strRx, ":")
            intFine = InStr(intInizio + 2, strRx, vbCrLf)
            If intFine > 0 Then
                strData = Mid(strRx, intInizio + 2)
                ' Upper-casing has no effect on "=*!"; the test only checks that the erase marker
                ' appears anywhere in the reply.
                If InStr(UCase(strRx), "=*!") > 0 Then
                    strReturn = "BKPERASED"
                Else
                    strReturn = ""
                End If
            Else
                strReturn = ""
            End If
        Else
            strReturn = ""
        End If

        RxMessage = ""
        Return strReturn
    End Function
    ''' <summary>
    ''' Serial-only AAL read, matching the non-TCPIP branch of cmdAAL.
    ''' </summary>
    Private Function cmdAALOLD(Optional CallingFormName As String = "") As String
        On Error GoTo errH

        Dim intInizio As Integer
        Dim intFine As Integer
        Dim strData As String, strReturn As String

        TxMessage = ""
        cmdAALOLD = ""
        TxMessage = CharUsedForComm & "<AAL"

        WriteSerial(CallingFormName)

        If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function
        Dim strRx As String = RxMessage
        If Mid(strRx, 1, 4) = "AAL:" Then
            intInizio = InStr(strRx, ":")
            intFine = InStr(intInizio + 1, strRx, vbCrLf)
            If intFine > 0 Then
                ' Exactly eight characters after the colon are taken: "AAL:12345678*!" gives
                ' "AAL,12345678". A shorter value pulls in the following "*!" and line-break
                ' characters.
                strData = Mid(strRx, intInizio + 1, 8)
                strReturn = "AAL," & strData
            Else
                strReturn = ""
            End If
        Else
            strReturn = ""
        End If

        RxMessage = ""
        Return strReturn
errH:   ' TimeOut o ErrorHandler
        Exit Function
    End Function
    ''' <summary>
    ''' Reads the AAL value as a fixed eight-character field and returns "AAL," plus it, or "" on
    ''' failure; the routed branch looks for its marker anywhere in the reply.
    ''' </summary>
    Private Function cmdAAL(Optional CallingFormName As String = "", Optional DeviceDestination As String = "", Optional DeviceSource As String = "") As String
        On Error GoTo errH
        Dim intInizio As Integer
        Dim intFine As Integer
        Dim strData As String, strReturn As String
        If CallingFormName = "TCPIP" Then

            TxMessage = ""
            cmdAAL = ""
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<AAL*!"

            RxON = True
            WriteSerial(CallingFormName)
            Dim NewThread As Thread
            NewThread = New Thread(New ParameterizedThreadStart(AddressOf ricevi))
            NewThread.Start("*!" & vbCrLf)
            While RxON
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(200)
            End While

            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function
            Dim strRx As String = RxMessage
            ' The routed reply must name the addressed destination before "AAL:"; the value is
            ' then taken after the first colon, as in the serial branch.
            If InStr(strRx, "C*SNG" & DeviceDestination & "AAL:") > 0 Then
                intInizio = InStr(strRx, ":")
                intFine = InStr(intInizio + 1, strRx, vbCrLf)
                If intFine > 0 Then
                    strData = Mid(strRx, intInizio + 1, 8)
                    strReturn = "AAL," & strData
                Else
                    strReturn = ""
                End If
            Else
                strReturn = ""
            End If

            RxMessage = ""
            Return strReturn
        Else

            TxMessage = ""
            cmdAAL = ""
            TxMessage = CharUsedForComm & "<AAL"

            WriteSerial(CallingFormName)

            If ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) = False Then Exit Function
            Dim strRx As String = RxMessage
            If Mid(strRx, 1, 4) = "AAL:" Then
                intInizio = InStr(strRx, ":")
                intFine = InStr(intInizio + 1, strRx, vbCrLf)
                If intFine > 0 Then
                    strData = Mid(strRx, intInizio + 1, 8)
                    strReturn = "AAL," & strData
                Else
                    strReturn = ""
                End If
            Else
                strReturn = ""
            End If

            RxMessage = ""
            Return strReturn
        End If
errH:   ' TimeOut o ErrorHandler
        Exit Function
    End Function
#End Region

#End Region
End Class
