' Implements device query and set commands over either a serial link or, when the caller passes
' "TCPIP", a framed "C*SNG"-plus-destination channel. Each command builds TxMessage, sends it with
' WriteSerial and reads the reply into RxMessage through ReadSerial with an end marker. It then
' checks the reply for an expected prefix or acknowledgement and returns a comma-joined value, an
' OK/KO tag or an empty string. The TCPIP path also raises RxON, starts a ricevi thread and pumps
' UI events until RxON drops, and only then reads. The UTR commands first gate on the firmware
' version, taken from the cached privDeviceFw or from a cmdVER call, and every method jumps to
' EndSub on any runtime error.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports System
Imports System.IO.Ports
Imports System.Windows.Forms

Imports clsNaNo

Partial Public Class NaNoProtocol
	Implements _NaNoProtocol
	
	'business logic e variabili private
	
    Private Function cmdUTR(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        ' Reads the UTR value and returns "UTR," plus the trimmed reply payload. It returns an
        ' empty string when the version gate stops it, when the reply does not match or when any
        ' statement raises an error, because the handler jumps straight to the end with the value
        ' set below.
        On Error GoTo EndSub

        ' This is set first so that every early exit and the error handler return an empty string.
        cmdUTR = ""

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer

        Dim FwName As String
        Dim tempLUNValues As String
        Dim LUNValues As String
        Dim BUFFERValues As String
        Dim response As String

        ' Only the exact text "TCPIP" selects the framed network path; any other caller name,
        ' including the default empty one, uses the plain serial command.
        If CallingFormName = "TCPIP" Then
            'se non ho ancora la versione del firmware
            If privDeviceFw = "" Then
                'mando il ver per ricever il firmware della strump
                FwName = cmdVER(CallingFormName, True, DeviceDestination, DeviceSource)
            Else
                ' A cached version gets " ->" appended because the parse below uses that marker to
                ' find where the version number ends.
                FwName = privDeviceFw & " ->"
            End If

            ' An empty version string skips the request entirely, leaving the result empty.
            If FwName <> "" Then
                'prendo il numero di versione del firmware
                'tolgo dalla sua versione numerica versione.release tutti i punti
                'quello che mi interessa e' il major 
                'er prendere la major release mi posiziono sul secondo punto 
                i = InStr(FwName, ".", CompareMethod.Binary)
                ' With no dot at all, the version gate is skipped and the request is still sent;
                ' with one dot but no second, the function returns empty.
                If i > 0 Then

                    j = InStr(i + 1, FwName, ".", CompareMethod.Binary)
                    If j > 0 Then

                        k = InStr(j + 1, FwName, " ->", CompareMethod.Binary)

                        ' Takes the text between the second dot and " ->". For "1.2.115 ->", i=2,
                        ' j=4 and k=8, so Mid(FwName, 5, 3) gives "115". If " ->" is missing, k is
                        ' 0, the length goes negative and the error handler returns an empty
                        ' result.
                        FwName = Mid(FwName, j + 1, k - j - 1)

                        'tolgo eventuali pounti
                        FwName = Replace(FwName, ".", "", 1, -1, CompareMethod.Binary)

                        'if converte implicitamente fw in integer
                        If (CInt(FwName) < 115) Then
                            ' Versions below 115 exit before anything is sent: "1.2.115" passes,
                            ' while "1.2.14" yields 14 and stops here. A non-numeric part makes
                            ' CInt raise, which also ends in EndSub.
                            Exit Function
                        End If
                    Else
                        Exit Function
                    End If
                End If


                TxMessage = ""
                cmdUTR = ""

                ' The network frame is "C*SNG", then the destination id, the command prefix
                ' character and "<UTR", closed with "*!".
                TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<UTR*!"

                ' RxON is raised before the write and before the receiver thread starts, because
                ' the wait loop below ends only once it turns False.
                RxON = True
                WriteSerial(CallingFormName)

                ' ricevi runs on its own thread with "*!"+CRLF as its argument while this thread
                ' waits.
                Dim T As Thread = New Thread(AddressOf ricevi)
                T.Start("*!" + vbCrLf)

                ' The loop keeps the UI responsive through DoEvents and sleeps TAGSIZE*20
                ' milliseconds per pass. Its only exit is RxON turning False.
                While RxON = True
                    Application.DoEvents()
                    Thread.Sleep(TAGSIZE * 20)
                End While

                ' ReadSerial is still called after the wait, with "*!"+CRLF as terminator. A False
                ' result exits with the empty value and leaves RxMessage as it is.
                If Not ReadSerial(False, CallingFormName, 0, "*!" + vbCrLf) Then
                    Exit Function
                End If

                response = RxMessage

                ' The tagged header "C*SNG" + destination + "UTR:" is searched anywhere in the
                ' reply, not only at its start.
                If InStr(response, "C*SNG" & DeviceDestination & "UTR:", CompareMethod.Binary) > 0 Then

                    ' i is the first colon in the whole reply, and a CRLF must follow it for the
                    ' payload to count.
                    i = InStr(response, ":", CompareMethod.Binary)
                    j = InStr(i + 1, response, vbCrLf, CompareMethod.Binary)

                    If j > 0 Then

                        tempLUNValues = Mid(response, i + 1)
                        ' Drops the last five characters of everything after the colon, so a tail
                        ' of 10 characters keeps its first 5. A tail shorter than five characters
                        ' gives a negative length, and the error handler then returns an empty
                        ' result.
                        BUFFERValues = Mid(tempLUNValues, 1, Len(tempLUNValues) - 5)

                        LUNValues = "UTR" & "," & Trim(BUFFERValues)
                    Else
                        LUNValues = ""
                    End If
                Else
                    LUNValues = ""
                End If

                ' Clearing RxMessage keeps this reply from being seen by the next command.
                RxMessage = ""
                cmdUTR = LUNValues

            End If
        Else

            'se non ho ancora la versione del firmware
            If privDeviceFw = "" Then
                'mando il ver per ricever il firmware della strump
                FwName = cmdVER(CallingFormName, True, "", "")
            Else
                ' The serial path repeats the same version gate, calling cmdVER with an empty
                ' destination and source.
                FwName = privDeviceFw & " ->"
            End If

            If FwName <> "" Then
                'prendo il numero di versione del firmware
                'tolgo dalla sua versione numerica versione.release tutti i punti
                'quello che mi interessa e' il major 
                'er prendere la major release mi posiziono sul secondo punto 
                i = InStr(FwName, ".", CompareMethod.Binary)
                If i > 0 Then

                    j = InStr(i + 1, FwName, ".", CompareMethod.Binary)
                    If j > 0 Then

                        k = InStr(j + 1, FwName, " ->", CompareMethod.Binary)

                        FwName = Mid(FwName, j + 1, k - j - 1)

                        'tolgo eventuali pounti
                        FwName = Replace(FwName, ".", "", 1, -1, CompareMethod.Binary)

                        'if converte implicitamente fw in integer
                        If (CInt(FwName) < 115) Then
                            Exit Function
                        End If
                    Else
                        Exit Function
                    End If
                End If


                TxMessage = ""
                cmdUTR = ""

                ' The serial request has no "C*SNG" frame and no "*!" closer, and it reads
                ' directly with ReadSerial without a receiver thread.
                TxMessage = CharUsedForComm & "<UTR"


                WriteSerial(CallingFormName)

                If Not ReadSerial(False, CallingFormName, 0, "*!" + vbCrLf) Then
                    Exit Function
                End If

                response = RxMessage

                ' Here the reply must start with "UTR:", unlike the substring search in the
                ' network path.
                If Mid(response, 1, 4) = "UTR:" Then

                    i = InStr(response, ":", CompareMethod.Binary)
                    j = InStr(i + 1, response, vbCrLf, CompareMethod.Binary)

                    If j > 0 Then

                        tempLUNValues = Mid(response, i + 1)
                        BUFFERValues = Mid(tempLUNValues, 1, Len(tempLUNValues) - 5)

                        LUNValues = "UTR" & "," & Trim(BUFFERValues)
                    Else
                        LUNValues = ""
                    End If
                Else
                    LUNValues = ""
                End If

                RxMessage = ""
                cmdUTR = LUNValues

            End If

        End If

EndSub:
    End Function

	''' <summary>
	''' Serial-only UTR setter that applies the same 115 version gate and sends "&gt;UTR" with
	''' strIsEnabled appended. It returns "UTRWOK" when "UTR:&gt;*!"+CRLF appears anywhere in the
	''' reply and "UTRWKO" otherwise; early exits and errors return an empty string.
	''' </summary>
	Private Function cmdUTRWOLD(ByVal strIsEnabled As String, Optional ByVal CallingFormName As String = "") As String
		On Error GoTo EndSub
		Dim Done As Boolean
		Dim LUNValues As String
		Dim i As Integer
		Dim j As Integer
        Dim k As Integer

        Dim FwName As String
        Dim tempLUNValues As String
        Dim response As String

        cmdUTRWOLD = ""

        Done = False

        tempLUNValues = ""
        LUNValues = ""

        ' This variant always queries cmdVER and never consults privDeviceFw.
        FwName = cmdVER(CallingFormName, True, "", "")

        If FwName <> "" Then

            'prendo il numero di verione del firmware
            'tolgo dalla sua versione numerica versione.release tutti i punti
            'quello che mi interessa e' il major 
            'er prendere la major release mi posiziono sul secondo punto 
            i = InStr(FwName, ".", CompareMethod.Binary)
            If i > 0 Then

                j = InStr(i + 1, FwName, ".", CompareMethod.Binary)
                If j > 0 Then

                    k = InStr(j + 1, FwName, " ->", CompareMethod.Binary)

                    FwName = Mid(FwName, j + 1, k - j - 1)

                    'tolgo eventuali pounti
                    FwName = Replace(FwName, ".", "", 1, -1, CompareMethod.Binary)

                    'if converte implicitamente fw in integer
                    If (CInt(FwName) < 115) Then
                        Exit Function
                    End If
                Else
                    Exit Function
                End If

            End If

            TxMessage = ""
            cmdUTRWOLD = ""

            TxMessage = CharUsedForComm & ">UTR" & strIsEnabled
            tempLUNValues = "*!" & vbCrLf

            WriteSerial(CallingFormName)

            ' TAGSIZE is passed as the third ReadSerial argument, where the readers pass 0. In
            ' this method tempLUNValues holds the end marker, not data.
            If Not ReadSerial(False, CallingFormName, TAGSIZE, tempLUNValues) Then
                Exit Function
            End If

            response = RxMessage

            Done = False

            If InStr(response, "UTR:>*!" & vbCrLf, CompareMethod.Binary) > 0 Then
                LUNValues = "UTRWOK"
            Else
                LUNValues = "UTRWKO"
            End If

            RxMessage = ""
            cmdUTRWOLD = LUNValues

        End If

EndSub:
    End Function

    ''' <summary>
    ''' Setter counterpart of cmdUTR with the same version gate and transport split; it sends
    ''' "&gt;UTR" followed by strIsEnabled and reports "UTRWOK" or "UTRWKO" from the
    ''' acknowledgement, or an empty string on early exit or error.
    ''' </summary>
    Private Function cmdUTRW(ByVal strIsEnabled As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        On Error GoTo EndSub

        Dim Done As Boolean
        Dim LUNValues As String
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer

        Dim FwName As String
        Dim tempLUNValues As String
        Dim response As String

        cmdUTRW = ""

        Done = False

        tempLUNValues = ""
        LUNValues = ""

        If CallingFormName = "TCPIP" Then

            'se non ho ancora la versione del firmware
            If privDeviceFw = "" Then
                'mando il ver per ricever il firmware della strump
                FwName = cmdVER(CallingFormName, True, DeviceDestination, DeviceSource)
            Else
                FwName = privDeviceFw & " ->"
            End If


            If FwName <> "" Then

                'prendo il numero di verione del firmware
                'tolgo dalla sua versione numerica versione.release tutti i punti
                'quello che mi interessa e' il major 
                'er prendere la major release mi posiziono sul secondo punto 
                i = InStr(FwName, ".", CompareMethod.Binary)
                If i > 0 Then

                    j = InStr(i + 1, FwName, ".", CompareMethod.Binary)
                    If j > 0 Then

                        k = InStr(j + 1, FwName, " ->", CompareMethod.Binary)

                        FwName = Mid(FwName, j + 1, k - j - 1)

                        'tolgo eventuali pounti
                        FwName = Replace(FwName, ".", "", 1, -1, CompareMethod.Binary)

                        'if converte implicitamente fw in integer
                        If (CInt(FwName) < 115) Then
                            Exit Function
                        End If
                    Else
                        Exit Function
                    End If

                End If

                TxMessage = ""
                cmdUTRW = ""

                ' strIsEnabled is sent verbatim between ">UTR" and "*!"; nothing here checks its
                ' content or length.
                TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">UTR" & strIsEnabled & "*!"
                tempLUNValues = "*!" & vbCrLf

                RxON = True
                WriteSerial(CallingFormName)

                Dim T As Thread = New Thread(AddressOf ricevi)
                T.Start("*!" + vbCrLf)

                While RxON = True
                    Application.DoEvents()
                    Thread.Sleep(TAGSIZE * 20)
                End While

                If Not ReadSerial(False, CallingFormName, TAGSIZE, tempLUNValues) Then
                    Exit Function
                End If

                response = RxMessage

                Done = False

                ' The network acknowledgement is "UTR:>*!" after the frame header; any other reply
                ' gives "UTRWKO".
                If InStr(response, "C*SNG" & DeviceDestination & "UTR:>*!", CompareMethod.Binary) > 0 Then
                    LUNValues = "UTRWOK"
                Else
                    LUNValues = "UTRWKO"
                End If

                RxMessage = ""
                cmdUTRW = LUNValues

            End If

        Else

            'se non ho ancora la versione del firmware
            If privDeviceFw = "" Then
                'mando il ver per ricever il firmware della strump
                FwName = cmdVER(CallingFormName, True, "", "")
            Else
                FwName = privDeviceFw & " ->"
            End If


            If FwName <> "" Then

                'prendo il numero di verione del firmware
                'tolgo dalla sua versione numerica versione.release tutti i punti
                'quello che mi interessa e' il major 
                'er prendere la major release mi posiziono sul secondo punto 
                i = InStr(FwName, ".", CompareMethod.Binary)
                If i > 0 Then

                    j = InStr(i + 1, FwName, ".", CompareMethod.Binary)
                    If j > 0 Then

                        k = InStr(j + 1, FwName, " ->", CompareMethod.Binary)

                        FwName = Mid(FwName, j + 1, k - j - 1)

                        'tolgo eventuali pounti
                        FwName = Replace(FwName, ".", "", 1, -1, CompareMethod.Binary)

                        'if converte implicitamente fw in integer
                        If (CInt(FwName) < 115) Then
                            Exit Function
                        End If
                    Else
                        Exit Function
                    End If

                End If

                TxMessage = ""
                cmdUTRW = ""

                TxMessage = CharUsedForComm & ">UTR" & strIsEnabled
                tempLUNValues = "*!" & vbCrLf

                WriteSerial(CallingFormName)

                If Not ReadSerial(False, CallingFormName, TAGSIZE, tempLUNValues) Then
                    Exit Function
                End If

                response = RxMessage

                Done = False

                ' The serial acknowledgement must include the trailing CRLF, which the network
                ' match does not require.
                If InStr(response, "UTR:>*!" & vbCrLf, CompareMethod.Binary) > 0 Then
                    LUNValues = "UTRWOK"
                Else
                    LUNValues = "UTRWKO"
                End If

                RxMessage = ""
                cmdUTRW = LUNValues

            End If

        End If

EndSub:
    End Function

        ''' <summary>
        ''' Serial-only MSISDN reader. It sends "&lt;MSISDN", waits for "&lt;*!"+CRLF and, if the
        ''' reply starts with "MSISDN:", returns the command prefix, "&lt;MSISDN," and the extracted
        ''' number.
        ''' </summary>
        Private Function cmdMSISDNOLD(Optional ByVal CallingFormName As String = "") As String
		On Error GoTo EndSub
			
		Dim i As Integer
		Dim j As Integer
		Dim response	As String
		Dim CNUM	As String
		
		cmdMSISDNOLD = ""
		
		
		TxMessage = ""
		cmdMSISDNOLD = ""
		
		
		TxMessage = CharUsedForComm & "<MSISDN"
		WriteSerial(CallingFormName)
				
        ' The terminator here is "<*!"+CRLF, not the "*!"+CRLF used by the other readers.
        If Not ReadSerial(False, CallingFormName, 0, "<*!" & vbCrLf) Then
            Exit Function
        End If
		
        response = RxMessage

        If Mid(response, 1, 7) = "MSISDN:" Then

            'devo prendere il seguente
            '/MSISDN: CNUM,"numero",,129 <*!

            i = InStr(UCase(response), "CNUM", CompareMethod.Binary)
            j = InStr(i + 1, response, ",", CompareMethod.Binary)

            If j > 0 Then
                ' The number starts seven characters after the C of "CNUM" (the tag plus three
                ' characters) and ends just before the first comma found after i. Positions from
                ' the upper-cased copy line up with the original because UCase keeps the length. A
                ' comma closer than that makes the length negative, and the error handler returns
                ' "".
                CNUM = Mid(response, i + Len("CNUM") + 3, j - 1 - i - Len("CNUM") - 3)
                ' Unlike the UTR and HMT readers, this result keeps CharUsedForComm and "<" in
                ' front of the name.
                cmdMSISDNOLD = CharUsedForComm & "<MSISDN" & "," & Trim(CNUM)
            Else
                cmdMSISDNOLD = ""
            End If
        Else
            cmdMSISDNOLD = ""
        End If


        RxMessage = ""
		' Exits before the label, so EndSub is reached only on error and returns whatever value
		' was last set.
		Exit Function
		
EndSub:
    End Function

    ''' <summary>
    ''' MSISDN reader with the TCPIP/serial split; both branches share the CNUM extraction and
    ''' result format of cmdMSISDNOLD.
    ''' </summary>
    Private Function cmdMSISDN(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        On Error GoTo EndSub

        Dim i As Integer
        Dim j As Integer
        Dim response As String
        Dim CNUM As String


        If CallingFormName = "TCPIP" Then

            TxMessage = ""
            cmdMSISDN = ""

            '          C*SNG<agg>
            '[0]: C*SNG10000011<MSISDN*![CR]
            '[1]: C*SNG000000011MSISDN:+CNUM,"numero",1,129[CR]
            '[2]: C*SNG000000011<*![CR]

            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<MSISDN*!"

            RxON = True
            WriteSerial(CallingFormName)

            Dim T As Thread = New Thread(AddressOf ricevi)
            T.Start("*!" + vbCrLf)

            While RxON = True
                Application.DoEvents()
                Thread.Sleep(TAGSIZE * 20)
            End While

            ' The receiver thread was given "*!"+CRLF, while ReadSerial here waits for "<*!"+CRLF.
            If Not ReadSerial(False, CallingFormName, 0, "<*!" & vbCrLf) Then
                Exit Function
            End If

            response = RxMessage

            ' The network reply is accepted when the "C*SNG" + destination + "MSISDN:" header
            ' appears anywhere in it.
            If InStr(response, "C*SNG" & DeviceDestination & "MSISDN:", CompareMethod.Binary) > 0 Then

                'devo prendere il seguente
                '/MSISDN: CNUM,"numero",,129 <*!

                i = InStr(UCase(response), "CNUM", CompareMethod.Binary)
                j = InStr(i + 1, response, ",", CompareMethod.Binary)

                If j > 0 Then
                    CNUM = Mid(response, i + Len("CNUM") + 3, j - 1 - i - Len("CNUM") - 3)
                    cmdMSISDN = CharUsedForComm & "<MSISDN" & "," & Trim(CNUM)
                Else
                    cmdMSISDN = ""
                End If
            Else
                cmdMSISDN = ""
            End If

        Else

            TxMessage = ""
            cmdMSISDN = ""


            TxMessage = CharUsedForComm & "<MSISDN"
            WriteSerial(CallingFormName)

            If Not ReadSerial(False, CallingFormName, 0, "<*!" & vbCrLf) Then
                Exit Function
            End If

            response = RxMessage

            If Mid(response, 1, 7) = "MSISDN:" Then

                'devo prendere il seguente
                '/MSISDN: CNUM,"numero",,129 <*!

                i = InStr(UCase(response), "CNUM", CompareMethod.Binary)
                j = InStr(i + 1, response, ",", CompareMethod.Binary)

                If j > 0 Then
                    CNUM = Mid(response, i + Len("CNUM") + 3, j - 1 - i - Len("CNUM") - 3)
                    cmdMSISDN = CharUsedForComm & "<MSISDN" & "," & Trim(CNUM)
                Else
                    cmdMSISDN = ""
                End If
            Else
                cmdMSISDN = ""
            End If

        End If

        ' Runs after either branch has parsed its reply; a ReadSerial failure exits earlier
        ' without clearing RxMessage.
        RxMessage = ""
        Exit Function

EndSub:
    End Function

        ''' <summary>
        ''' Serial-only writer that sends "&gt;MSISDN" and the number forced to exactly 21
        ''' characters. It returns "MSISDNWOK" if "MSISDN:&gt;*!"+CRLF appears in the reply,
        ''' otherwise "MSISDNWKO".
        ''' </summary>
        Private Function cmdMSISDNWOLD(ByVal strTel As String, Optional ByVal CallingFormName As String = "") As String
		On Error GoTo EndSub
			
		Dim Done As Boolean
		Dim k As Long
		Dim tempstr As String
		Dim TELValues	As String
		Dim strEndRx As String
		Dim response As String

        cmdMSISDNWOLD = ""
		
		Done = False
		strEndRx = ""
		tempstr = ""
		
		' Builds a run of 21 "F" characters used as padding.
		For k = 1 To 21
			tempstr = tempstr & "F"
		Next k
		
		TxMessage = ""
		TELValues = ""
		
		
		' Left(strTel & 21 F's, 21) always yields 21 characters: "123" becomes "123" followed by
		' 18 F's, and a 25-character input is cut to its first 21.
		TxMessage = CharUsedForComm & ">MSISDN" & Left(strTel & tempstr, 21)
		strEndRx = "*!" & vbCrLf
		
		WriteSerial(CallingFormName)
		
		'valutare il size in ingresso
		If Not ReadSerial(False, CallingFormName, TAGSIZE, strEndRx) Then
			Exit Function
		End If
		
        response = RxMessage

        Done = False

        If InStr(response, "MSISDN:>*!" & vbCrLf, CompareMethod.Binary) > 0 Then
            TELValues = "MSISDNWOK"
        Else
            TELValues = "MSISDNWKO"
        End If

        RxMessage = ""
        cmdMSISDNWOLD = TELValues

EndSub:
    End Function

    ''' <summary>
    ''' Writer with the TCPIP/serial split; the padded 21-character field is the same on both paths,
    ''' and the network path adds the frame and "*!".
    ''' </summary>
    Private Function cmdMSISDNW(ByVal strTel As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        On Error GoTo EndSub

        Dim Done As Boolean
        Dim k As Long
        Dim tempstr As String
        Dim TELValues As String
        Dim strEndRx As String
        Dim response As String

        cmdMSISDNW = ""

        Done = False
        strEndRx = ""
        tempstr = ""

        ' The pad is built before the branch because both paths use it.
        For k = 1 To 21
            tempstr = tempstr & "F"
        Next k

        If CallingFormName = "TCPIP" Then

            TxMessage = ""
            TELValues = ""


            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">MSISDN" & Left(strTel & tempstr, 21) & "*!"
            strEndRx = "*!" & vbCrLf

            RxON = True
            WriteSerial(CallingFormName)

            Dim T As Thread = New Thread(AddressOf ricevi)
            T.Start("*!" + vbCrLf)

            While RxON = True
                Application.DoEvents()
                Thread.Sleep(TAGSIZE * 20)
            End While

            If Not ReadSerial(False, CallingFormName, TAGSIZE, strEndRx) Then
                Exit Function
            End If

            response = RxMessage

            Done = False

            ' The network acknowledgement is matched without CRLF, the serial one below with it.
            If InStr(response, "C*SNG" & DeviceDestination & "MSISDN:>*!", CompareMethod.Binary) > 0 Then
                TELValues = "MSISDNWOK"
            Else
                TELValues = "MSISDNWKO"
            End If

        Else


            TxMessage = ""
            TELValues = ""


            TxMessage = CharUsedForComm & ">MSISDN" & Left(strTel & tempstr, 21)
            strEndRx = "*!" & vbCrLf

            WriteSerial(CallingFormName)

            'valutare il size in ingresso
            If Not ReadSerial(False, CallingFormName, TAGSIZE, strEndRx) Then
                Exit Function
            End If

            response = RxMessage

            Done = False

            If InStr(response, "MSISDN:>*!" & vbCrLf, CompareMethod.Binary) > 0 Then
                TELValues = "MSISDNWOK"
            Else
                TELValues = "MSISDNWKO"
            End If

        End If


        RxMessage = ""
        ' A ReadSerial failure exits before this line, keeping the empty result set at the top.
        cmdMSISDNW = TELValues

EndSub:
    End Function

        ''' <summary>
        ''' Serial-only HMT reader that takes the three characters right after the first colon,
        ''' converts them with CInt and returns "HMT," plus the number.
        ''' </summary>
        Private Function cmdHMTOLD(Optional ByVal CallingFormName As String = "") As String
		On Error GoTo EndSub
			
		Dim i As Integer
		Dim j As Integer
		
		Dim response As String
		Dim MODEValues As String
		
		cmdHMTOLD = ""
		
		
		TxMessage = ""
		cmdHMTOLD = ""
		
		
		TxMessage = CharUsedForComm & "<HMT"
		'appena trasmessa completa la richiesta del comando passo alla ricezione
		WriteSerial(CallingFormName)
				
        If Not ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) Then
            Exit Function
        End If
		
        response = RxMessage

        If Mid(response, 1, 4) = "HMT:" Then

            i = InStr(response, ":", CompareMethod.Binary)
            j = InStr(i + 1, response, vbCrLf, CompareMethod.Binary)


            If j > 0 Then
                MODEValues = Mid(response, i + 1, 3)
                ' CInt drops leading zeros, so "007" becomes "HMT,7". Non-numeric characters make
                ' CInt raise, and the error handler returns the "" already set.
                cmdHMTOLD = "HMT" & "," & CInt(MODEValues)
            Else
                cmdHMTOLD = ""
            End If
        Else
            cmdHMTOLD = ""
        End If

        RxMessage = ""
		
        Exit Function
EndSub:
    End Function

    ''' <summary>
    ''' HMT reader with the TCPIP/serial split, using the same three-character field and conversion
    ''' as cmdHMTOLD.
    ''' </summary>
    Private Function cmdHMT(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        On Error GoTo EndSub

        Dim i As Integer
        Dim j As Integer

        Dim response As String
        Dim MODEValues As String

        If CallingFormName = "TCPIP" Then

            TxMessage = ""
            cmdHMT = ""


            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<HMT*!"

            'appena trasmessa completa la richiesta del comando passo alla ricezione
            RxON = True
            WriteSerial(CallingFormName)

            Dim T As Thread = New Thread(AddressOf ricevi)
            T.Start("*!" + vbCrLf)

            While RxON = True
                Application.DoEvents()
                Thread.Sleep(TAGSIZE * 20)
            End While


            If Not ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) Then
                Exit Function
            End If

            response = RxMessage

            ' The network reply is accepted when the "C*SNG" + destination + "HMT:" header appears
            ' anywhere, while the serial branch below requires "HMT:" at the start.
            If InStr(response, "C*SNG" & DeviceDestination & "HMT:", CompareMethod.Binary) > 0 Then

                i = InStr(response, ":", CompareMethod.Binary)
                j = InStr(i + 1, response, vbCrLf, CompareMethod.Binary)


                If j > 0 Then
                    MODEValues = Mid(response, i + 1, 3)
                    cmdHMT = "HMT" & "," & CInt(MODEValues)
                Else
                    cmdHMT = ""
                End If
            Else
                cmdHMT = ""
            End If

            RxMessage = ""

            Exit Function

        Else

            TxMessage = ""
            cmdHMT = ""


            TxMessage = CharUsedForComm & "<HMT"
            'appena trasmessa completa la richiesta del comando passo alla ricezione
            WriteSerial(CallingFormName)

            If Not ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) Then
                Exit Function
            End If

            response = RxMessage

            If Mid(response, 1, 4) = "HMT:" Then

                i = InStr(response, ":", CompareMethod.Binary)
                j = InStr(i + 1, response, vbCrLf, CompareMethod.Binary)


                If j > 0 Then
                    MODEValues = Mid(response, i + 1, 3)
                    cmdHMT = "HMT" & "," & CInt(MODEValues)
                Else
                    cmdHMT = ""
                End If
            Else
                cmdHMT = ""
            End If

            RxMessage = ""

        End If

EndSub:
    End Function

    ''' <summary>
    ''' Serial-only HMT writer that sends "&gt;HMT" with intDurata as a three-digit field. It
    ''' returns "HMTWOK" only if the reply begins exactly with "HMT:&gt;*!"+CRLF.
    ''' </summary>
    Private Function cmdHMTWOLD(ByVal intDurata As Integer, Optional ByVal CallingFormName As String = "") As String
        On Error GoTo EndSub

        TxMessage = ""
        cmdHMTWOLD = ""

        ' Right("000" & value, 3) zero-pads to three digits: 5 gives "005" and 42 gives "042",
        ' while 1234 keeps only "234".
        TxMessage = CharUsedForComm & ">HMT" & Right("000" & CStr(intDurata), 3)

        'appena trasmessa completa la richiesta del comando passo alla ricezione
        WriteSerial(CallingFormName)

        If Not ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) Then
            Exit Function
        End If

        Dim response As String = RxMessage

        ' The nine characters compared are "HMT:>*!" plus CR and LF, so the acknowledgement must
        ' sit at the very start of the reply.
        If Mid(response, 1, 9) = "HMT:>*!" & vbCrLf Then
            cmdHMTWOLD = "HMTWOK"
        Else
            cmdHMTWOLD = "HMTWKO"
        End If

        RxMessage = ""

        Exit Function

EndSub:
    End Function

    ''' <summary>
    ''' HMT writer with the TCPIP/serial split; the network acknowledgement may appear anywhere
    ''' after the frame header, while the serial one must begin the reply.
    ''' </summary>
    Private Function cmdHMTW(ByVal intDurata As Integer, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
        On Error GoTo EndSub

        If CallingFormName = "TCPIP" Then

            ''[0]: C*SNG<agg>3<HMT>000*![CR]
            ' [1]: C*SNG000000011HMT:>*![CR]

            TxMessage = ""
            cmdHMTW = ""

            ' The network frame wraps the same three-digit field as the serial path and is closed
            ' with "*!".
            TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">HMT" & Right("000" & CStr(intDurata), 3) & "*!"

            'appena trasmessa completa la richiesta del comando passo alla ricezione
            RxON = True
            WriteSerial(CallingFormName)

            Dim T As Thread = New Thread(AddressOf ricevi)
            T.Start("*!" + vbCrLf)

            While RxON = True
                Application.DoEvents()
                Thread.Sleep(TAGSIZE * 20)
            End While

            If Not ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) Then
                Exit Function
            End If

            Dim response As String = RxMessage

            If InStr(response, "C*SNG" & DeviceDestination & "HMT:>*!", CompareMethod.Binary) > 0 Then
                cmdHMTW = "HMTWOK"
            Else
                cmdHMTW = "HMTWKO"
            End If

            RxMessage = ""

            Exit Function

        Else

            TxMessage = ""
            cmdHMTW = ""

            TxMessage = CharUsedForComm & ">HMT" & Right("000" & CStr(intDurata), 3)

            'appena trasmessa completa la richiesta del comando passo alla ricezione
            WriteSerial(CallingFormName)

            If Not ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) Then
                Exit Function
            End If

            Dim response As String = RxMessage

            If Mid(response, 1, 9) = "HMT:>*!" & vbCrLf Then
                cmdHMTW = "HMTWOK"
            Else
                cmdHMTW = "HMTWKO"
            End If

            RxMessage = ""

        End If

EndSub:
    End Function

    ''' <summary>
    ''' Serial-only YGG reader that returns "YGG," plus the three characters after the first colon
    ''' as raw text, without numeric conversion. It returns "" when the reply does not start with
    ''' "YGG:" or has no CRLF after the colon.
    ''' </summary>
    Private Function cmdYGGOLD(Optional ByVal CallingFormName As String = "") As String
        On Error GoTo EndSub

        Dim i As Integer
        Dim j As Integer

        Dim response As String
        Dim VINValues As String

        cmdYGGOLD = ""

        '-Inserire stringa: sYGG per manutenzione
        '       conteggio sORE ed sMINUTI.
        '-Inserire stringa: sUTR
        '       Indica sorgente selezionata

        TxMessage = ""
        cmdYGGOLD = ""


        TxMessage = CharUsedForComm & "<YGG"
        'appena trasmessa completa la richiesta del comando passo alla ricezione
        WriteSerial(CallingFormName)

        If Not ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) Then
            Exit Function
        End If

        response = RxMessage

        If Mid(response, 1, 4) = "YGG:" Then

            'rcord di dati giornaliero
            'al momento ed ovviamente esteticamente

            '<YGG:000,000,000,000*![cr][
            i = InStr(response, ":", CompareMethod.Binary)
            j = InStr(i + 1, response, vbCrLf, CompareMethod.Binary)

            If j > 0 Then

                ' Only the first three characters after the colon are kept; any further
                ' comma-separated fields in the reply are dropped.
                VINValues = Mid(response, i + 1, 3)
                cmdYGGOLD = "YGG" & "," & VINValues
            Else
                cmdYGGOLD = ""
            End If
        Else
            cmdYGGOLD = ""
        End If

        RxMessage = ""

        Exit Function

EndSub:
    End Function

End Class
