' Sends text commands to a device and parses its replies: read and write general data (GD), read
' and write the CSL settings, and read one WAY entry. Each local function fills the shared
' TxMessage, sends it with WriteSerial, waits with ReadSerial for a reply ending in "*!" plus
' CRLF, parses the shared RxMessage and then clears it. When CallingFormName is "TCPIP", the frame
' is wrapped in "C*SNG", the destination and "*!". A thread runs ricevi, and the caller polls RxON
' before reading. The Remote variants use TxMessageOUT and RxMessageOUT through WriteModemGSM and
' ReadModemGSM, with up to six attempts. A mismatched reply gives an empty string, and a jump to
' ErrorType leaves the result as Nothing.
Option Strict Off
Option Explicit On
Imports System.Threading
Partial Public Class NaNoProtocol
	Implements _NaNoProtocol
	
	'Read General Data
	Private Function cmdGD(ByVal strFun As String, ByVal strAddress As String, ByVal strNumData As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
		' POS1 is the first colon in the reply and POS2 the first CRLF after it. POS2 is only
		' tested for presence, because the payload is cut from POS1 to the end of the reply.
		Dim POS1, POS2 As Integer
		Dim RET_CMD As String
		Dim tempString As String
		Dim L1 As String
		Dim th As System.Threading.Thread
		On Error GoTo ErrorType
		
		' The TCPIP route addresses a device by DeviceDestination and must see that same
		' destination echoed in the reply. The other route sends the bare command.
		If CallingFormName = "TCPIP" Then
			
			TxMessage = ""
			RET_CMD = ""
			' With destination "X" and strFun "A", address "01" and count "2", the frame is
			' "C*SNGX", then CharUsedForComm, then "<GDA01,2*!".
			TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<GD" & strFun & strAddress & "," & strNumData & "*!"
			
			' RxON is raised before sending so the wait loop below has something to wait on. This
			' function never lowers it, so the loop ends only when other code clears RxON.
			RxON = True
			Call WriteSerial(CallingFormName)
			th = New System.Threading.Thread(AddressOf ricevi)
			' ricevi receives the reply terminator as its start argument.
			th.Start("*!" & vbCrLf)
			While RxON
				' DoEvents keeps the form responsive during the 200 ms polling steps.
				System.Windows.Forms.Application.DoEvents()
				System.Threading.Thread.Sleep(200)
			End While
			' ReadSerial is still called after the receiving thread finishes, with a timeout
			' argument of 3. A False result skips parsing and leaves RxMessage uncleared.
			If Not ReadSerial(False, CallingFormName, 3, "*!" & vbCrLf) Then
				GoTo ErrorType
			End If
			tempString = RxMessage
			' On this route the expected header may appear anywhere in the reply, not only at its
			' start.
			If InStr(tempString, "C*SNG" & DeviceDestination & "GD" & strFun & ":") > 0 Then
				POS1 = InStr(tempString, ":")
				POS2 = InStr(POS1 + 1, tempString, vbCr & vbLf)
				If POS2 > 0 Then
					' Mid with no length keeps everything after the colon, including the trailing
					' terminator. For the reply "GDA:123*!" plus CRLF the result is "GD,123*!"
					' plus CRLF.
					L1 = Mid(tempString, POS1 + 1)
					cmdGD = "GD," & L1
				Else
					cmdGD = ""
				End If
			Else
				cmdGD = ""
			End If
			' Clearing the shared buffer keeps the next command from parsing this reply.
			RxMessage = ""
			Exit Function
			
		Else
			
			TxMessage = ""
			RET_CMD = ""
			TxMessage = CharUsedForComm & "<GD" & strFun & strAddress & "," & strNumData
			Call WriteSerial(CallingFormName)
			If Not ReadSerial(False, CallingFormName, 3, "*!" & vbCrLf) Then
				GoTo ErrorType
			End If
			tempString = RxMessage
			' The four-character prefix can only equal "GD" & strFun & ":" when strFun is exactly
			' one character. Any longer code always yields "".
			If Mid(tempString, 1, 4) = "GD" & strFun & ":" Then
				POS1 = InStr(tempString, ":")
				POS2 = InStr(POS1 + 1, tempString, vbCr & vbLf)
				If POS2 > 0 Then
					L1 = Mid(tempString, POS1 + 1)
					cmdGD = "GD," & L1
				Else
					cmdGD = ""
				End If
			Else
				cmdGD = ""
			End If
			RxMessage = ""
			Exit Function
			
		End If
		
' No result is assigned on this path, so the caller gets Nothing rather than "".
ErrorType: 
		
	End Function
	
	'Read General Data when using Remote Comm
	Private Function cmdGDRemote(ByVal strFun As String, ByVal strAddress As String, ByVal strNumData As String, Optional ByVal FromScheduling As Boolean = False, Optional ByVal CallingFormName As String = "") As String
		
		Dim POS1, POS2 As Integer
		Dim tempString As String
		Dim L1 As String
		
		Dim iAttempt As Long
		
		Dim iTmt As Integer
		On Error GoTo ErrorType
		
		' The scheduled path allows a longer read timeout, 6 against 3.
		If FromScheduling Then
			iTmt = 6
		Else
			iTmt = 3
		End If
		
		' There are six attempts at most. Without FromScheduling, the first failed read jumps to
		' ErrorType, so only the scheduled path really retries.
		For iAttempt = 0 To 5 Step 1
			
			TxMessageOUT = ""
			cmdGDRemote = ""
			TxMessageOUT = CharUsedForComm & "<GD" & strFun & strAddress & "," & strNumData
			Call WriteModemGSM(TxMessageOUT & vbCrLf, CallingFormName)
			If Not ReadModemGSM(iTmt, False, CallingFormName, 0, "*!" & vbCrLf) Then
				If FromScheduling Then
					
					' A failed scheduled read clears the buffer. If every attempt fails, the
					' parsing below sees an empty string and returns "".
					RxMessageOUT = ""
				Else
					GoTo ErrorType
				End If
			Else
				If FromScheduling Then
					' A scheduled reply is accepted only if it contains the echoed command. The
					' buffer is then cut to start at that echo; otherwise the loop sends again. If
					' no attempt finds the echo, the text of the last reply stays in the buffer
					' for parsing.
					If InStr(1, RxMessageOUT, CharUsedForComm & "<GD") > 0 Then
						RxMessageOUT = Mid(RxMessageOUT, InStr(1, RxMessageOUT, CharUsedForComm & "<GD"))
						Exit For
					Else
					End If
				Else
					Exit For
				End If
			End If
			
		Next 
		
		
		tempString = RxMessageOUT
		
		' This equality needs CharUsedForComm to be one character, so that CharUsedForComm & "<GD"
		' is four characters long.
		If Mid(tempString, 1, 4) = CharUsedForComm & "<GD" Then
			
			' The payload starts at a fixed character 25 of the echoed reply, instead of after a
			' searched colon as in cmdGD.
			POS1 = 24
			POS2 = InStr(POS1 + 1, tempString, vbCr & vbLf)
			If POS2 > 0 Then
				L1 = Mid(tempString, POS1 + 1)
				cmdGDRemote = "GD," & L1
			Else
				cmdGDRemote = ""
			End If
		Else
			cmdGDRemote = ""
		End If
		RxMessageOUT = ""
		Exit Function
ErrorType: 
		
	End Function
	
	'Read General Data and Write it
	Private Function cmdGDWOLD(ByVal strFun As String, ByVal strAddress As String, ByVal strNumData As String, ByVal strData As String, Optional ByVal CallingFormName As String = "") As String
		
		Dim RET_CMD As String
		Dim tempString As String
		On Error GoTo ErrorType
		
		TxMessage = ""
		RET_CMD = ""
		' ">" selects a write. The data follows the count after a second comma.
		TxMessage = CharUsedForComm & ">GD" & strFun & strAddress & "," & strNumData & "," & strData
		Call WriteSerial(CallingFormName)
		' The read timeout argument here is 4, not the 3 used for reads.
		If Not ReadSerial(False, CallingFormName, 4, "*!" & vbCrLf) Then
			GoTo ErrorType
		End If
		tempString = RxMessage
		' The success reply is checked as an exact nine-character prefix. "GD" (2) plus a
		' one-character strFun (1), ":" (1), ">*!" (3) and CRLF (2) give 9.
		If Mid(tempString, 1, 9) = "GD" & strFun & ":" & ">*!" & vbCrLf Then 
			cmdGDWOLD = "GD" & strFun & "WOK"
		Else
			' A reply that arrives but does not match gives "GD" & strFun & "WKO". Only a failed
			' read gives Nothing.
			cmdGDWOLD = "GD" & strFun & "WKO"
		End If
		RxMessage = ""
		Exit Function
		
ErrorType: 
		
	End Function
	
	Private Function cmdGDW(ByVal strFun As String, ByVal strAddress As String, ByVal strNumData As String, ByVal strData As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
		Dim RET_CMD As String
		Dim tempString As String
		Dim th As System.Threading.Thread
		On Error GoTo ErrorType
		
		If CallingFormName = "TCPIP" Then
			
			TxMessage = ""
			RET_CMD = ""
			TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">GD" & strFun & strAddress & "," & strNumData & "," & strData & "*!"
			
			RxON = True
			Call WriteSerial(CallingFormName)
			th = New System.Threading.Thread(AddressOf ricevi)
			th.Start("*!" & vbCrLf)
			While RxON
				System.Windows.Forms.Application.DoEvents()
				System.Threading.Thread.Sleep(200)
			End While
			If Not ReadSerial(False, CallingFormName, 4, "*!" & vbCrLf) Then
				GoTo ErrorType
			End If
			tempString = RxMessage
			' On the TCPIP route the acknowledgement may sit anywhere in the reply, and no CRLF is
			' required after it.
			If InStr(tempString, "C*SNG" & DeviceDestination & "GD" & strFun & ":" & ">*!") > 0 Then
				cmdGDW = "GD" & strFun & "WOK"
			Else
				cmdGDW = "GD" & strFun & "WKO"
			End If
			RxMessage = ""
			Exit Function
			
		Else
			
			TxMessage = ""
			RET_CMD = ""
			TxMessage = CharUsedForComm & ">GD" & strFun & strAddress & "," & strNumData & "," & strData
			Call WriteSerial(CallingFormName)
			' The serial branch repeats the same exact nine-character check used by cmdGDWOLD.
			If Not ReadSerial(False, CallingFormName, 4, "*!" & vbCrLf) Then
				GoTo ErrorType
			End If
			tempString = RxMessage
			If Mid(tempString, 1, 9) = "GD" & strFun & ":" & ">*!" & vbCrLf Then 
				cmdGDW = "GD" & strFun & "WOK"
			Else
				cmdGDW = "GD" & strFun & "WKO"
			End If
			RxMessage = ""
			Exit Function
			
		End If
		
ErrorType: 
		
	End Function
	
	Private Function cmdGDWRemote(ByVal strFun As String, ByVal strAddress As String, ByVal strNumData As String, ByVal strData As String, Optional ByVal FromScheduling As Boolean = False, Optional ByVal CallingFormName As String = "") As String
		
		Dim RET_CMD As String
		Dim tempString As String
		
		Dim L1 As Integer
		Dim L2 As Integer
		
		Dim L1a As String
		Dim iAttempt As Long
		
		Dim iTmt As Integer
		On Error GoTo ErrorType
		
		If FromScheduling Then
			iTmt = 6
		Else
			iTmt = 3
		End If
		
		' Unlike cmdGDRemote, the first successful read ends the loop whatever the reply contains.
		For iAttempt = 0 To 5 Step 1
			
			TxMessageOUT = ""
			RET_CMD = ""
			TxMessageOUT = CharUsedForComm & ">GD" & strFun & strAddress & "," & strNumData & "," & strData
			Call WriteModemGSM(TxMessageOUT & vbCrLf, CallingFormName)
			If Not ReadModemGSM(iTmt, False, CallingFormName, 0, "*!" & vbCrLf) Then
				If FromScheduling Then
					
					RxMessageOUT = ""
				Else
					GoTo ErrorType
				End If
			Else
				Exit For
			End If
			
		Next 
		
		tempString = RxMessageOUT
		' The reply must begin with the echoed write command to be parsed at all.
		If Mid(tempString, 1, 4) = CharUsedForComm & ">GD" Then
			
			' L1 is the first CRLF and L2 the next one after it. The reply must therefore hold at
			' least two CRLF-terminated lines.
			L1 = InStr(1, tempString, vbCr & vbLf)
			L2 = InStr(L1 + 2, tempString, vbCr & vbLf)
			
			If L2 > 0 Then
				
				L1a = Mid(tempString, L1)
				
				' Success is recognised only by the text "GD" & strFun & ":Updated" anywhere in
				' the reply. A missing acknowledgement returns "", not a WKO code.
				If InStr(tempString, "GD" & strFun & ":Updated") > 0 Then
					cmdGDWRemote = "GD" & strFun & "WOK"
				Else
					cmdGDWRemote = ""
				End If
				
				
			Else
				cmdGDWRemote = ""
			End If
		Else
			cmdGDWRemote = ""
		End If
		RxMessageOUT = ""
		Exit Function
ErrorType: 
	End Function
	
	
	Private Function cmdCSLOLD(Optional ByVal CallingFormName As String = "") As String
		
		Dim POS1, POS2 As Integer
		Dim RET_CMD As String
		Dim tempString As String
		Dim L1 As String
		On Error GoTo ErrorType
		
		TxMessage = ""
		RET_CMD = ""
		TxMessage = CharUsedForComm & "<CSL"
		Call WriteSerial(CallingFormName)
		' The timeout argument is 0 for every CSL and WAY exchange in this file.
		If Not ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) Then
			GoTo ErrorType
		End If
		tempString = RxMessage
		If Mid(tempString, 1, 4) = "CSL:" Then
			POS1 = InStr(tempString, ":")
			' The CSL reply is validated by its "*!" plus CRLF terminator rather than by a bare
			' CRLF.
			POS2 = InStr(POS1 + 1, tempString, "*!" & vbCrLf)
			If POS2 > 0 Then
				L1 = Mid(tempString, POS1 + 1)
				' Trim removes only spaces around the payload. Everything after the colon,
				' terminator included, stays in the result.
				cmdCSLOLD = "CSL," & Trim(L1)
			Else
				cmdCSLOLD = ""
			End If
		Else
			cmdCSLOLD = ""
		End If
		RxMessage = ""
		Exit Function
ErrorType: 
	End Function
	
	Private Function cmdCSL(Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
		
		Dim POS1, POS2 As Integer
		Dim RET_CMD As String
		Dim tempString As String
		Dim L1 As String
		Dim th As System.Threading.Thread
		On Error GoTo ErrorType
		
		If CallingFormName = "TCPIP" Then
			
			TxMessage = ""
			RET_CMD = ""
			TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "<CSL" & "*!"
			
			RxON = True
			Call WriteSerial(CallingFormName)
			th = New System.Threading.Thread(AddressOf ricevi)
			th.Start("*!" & vbCrLf)
			While RxON
				System.Windows.Forms.Application.DoEvents()
				System.Threading.Thread.Sleep(200)
			End While
			If Not ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) Then
				GoTo ErrorType
			End If
			tempString = RxMessage
			' The check passes only when the reply holds the "C*SNG" header with DeviceDestination
			' immediately before "CSL:". POS1 is then the first colon in the whole reply.
			If InStr(tempString, "C*SNG" & DeviceDestination & "CSL:") > 0 Then
				POS1 = InStr(tempString, ":")
				POS2 = InStr(POS1 + 1, tempString, "*!" & vbCrLf)
				If POS2 > 0 Then
					L1 = Mid(tempString, POS1 + 1)
					cmdCSL = "CSL," & Trim(L1)
				Else
					cmdCSL = ""
				End If
			Else
				cmdCSL = ""
			End If
			RxMessage = ""
			Exit Function
			
		Else
			
			TxMessage = ""
			RET_CMD = ""
			TxMessage = CharUsedForComm & "<CSL"
			Call WriteSerial(CallingFormName)
			If Not ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) Then
				GoTo ErrorType
			End If
			tempString = RxMessage
			If Mid(tempString, 1, 4) = "CSL:" Then
				POS1 = InStr(tempString, ":")
				POS2 = InStr(POS1 + 1, tempString, "*!" & vbCrLf)
				If POS2 > 0 Then
					L1 = Mid(tempString, POS1 + 1)
					cmdCSL = "CSL," & Trim(L1)
				Else
					cmdCSL = ""
				End If
			Else
				cmdCSL = ""
			End If
			RxMessage = ""
			Exit Function
			
		End If
		
ErrorType: 
		
	End Function
	
	Private Function cmdCSLRemote(Optional ByVal FromScheduling As Boolean = False, Optional ByVal CallingFormName As String = "") As String
		
		
		Dim POS1, POS2 As Integer
		Dim tempString As String
		Dim L1 As String
		
		Dim iAttempt As Long
		
		Dim iTmt As Integer
		On Error GoTo ErrorType
		
		If FromScheduling Then
			iTmt = 6
		Else
			iTmt = 3
		End If
		
		For iAttempt = 0 To 5 Step 1
			
			TxMessageOUT = ""
			cmdCSLRemote = ""
			TxMessageOUT = CharUsedForComm & "<CSL"
			Call WriteModemGSM(TxMessageOUT & vbCrLf, CallingFormName)
			If Not ReadModemGSM(iTmt, False, CallingFormName, 0, "*!" & vbCrLf) Then
				If FromScheduling Then
					
					RxMessageOUT = ""
				Else
					GoTo ErrorType
				End If
			Else
				' As in cmdGDRemote, a scheduled reply must contain the echoed "<CSL" command or
				' the request is sent again.
				If FromScheduling Then
					If InStr(1, RxMessageOUT, CharUsedForComm & "<CSL") > 0 Then
						RxMessageOUT = Mid(RxMessageOUT, InStr(1, RxMessageOUT, CharUsedForComm & "<CSL"))
						Exit For
					Else
					End If
				Else
					Exit For
				End If
			End If
			
		Next 
		
		
		tempString = RxMessageOUT
		
		' Five characters are compared because the echoed prefix is CharUsedForComm plus "<CSL".
		' CharUsedForComm is assumed to be one character.
		If Mid(tempString, 1, 5) = CharUsedForComm & "<CSL" Then
			
			' The payload is taken from character 8 onward, a fixed offset past the echoed
			' command.
			POS1 = 7
			POS2 = InStr(POS1 + 1, tempString, vbCr & vbLf)
			If POS2 > 0 Then
				L1 = Mid(tempString, POS1 + 1)
				cmdCSLRemote = "CSL," & L1
			Else
				cmdCSLRemote = ""
			End If
		Else
			cmdCSLRemote = ""
		End If
		RxMessageOUT = ""
		Exit Function
ErrorType: 
	End Function
	
	Private Function cmdCSLWOLD(ByVal hhON As String, ByVal nnON As String, ByVal WdayON As String, ByVal MMON As String, ByVal WKON As String, ByVal Time As String, ByVal hhOFF As String, ByVal nnOFF As String, ByVal WdayOFF As String, ByVal MMOFF As String, ByVal WKOFF As String, ByVal dum As String, Optional ByVal CallingFormName As String = "") As String
		
		Dim RET_CMD As String
		Dim tempString As String
		Dim Retcode As Boolean
		Dim RET_CMDW As String
		On Error GoTo ErrorType
		
		Retcode = False
		TxMessage = ""
		RET_CMD = ""
		' dum "01" sends the short "=CSL" command with none of the time fields. Any other value
		' sends ">CSL" with all the fields and dum joined without separators, so each field must
		' already have its final width.
		If dum = "01" Then
			TxMessage = CharUsedForComm & "=CSL"
		Else
			TxMessage = CharUsedForComm & ">CSL" & hhON & nnON & WdayON & MMON & WKON & Time & hhOFF & nnOFF & WdayOFF & MMOFF & WKOFF & dum
		End If
		Call WriteSerial(CallingFormName)
		If Not ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) Then
			GoTo ErrorType
		End If
		tempString = RxMessage
		Retcode = False
		' The acknowledgement expected depends on which form was sent: "=" then the terminator for
		' "=CSL", or ">" then the terminator for ">CSL".
		If dum = "01" Then
			If InStr(tempString, "=" & "*!" & vbCrLf) > 0 Then
				Retcode = True
			Else
				Retcode = False
			End If
		Else
			If InStr(tempString, ">" & "*!" & vbCrLf) > 0 Then
				Retcode = True
			Else
				Retcode = False
			End If
		End If
		If Retcode Then
			RET_CMDW = "CSLWOK"
		Else
			RET_CMDW = "CSLWKO"
		End If
		cmdCSLWOLD = RET_CMDW
		RxMessage = ""
		Exit Function
ErrorType: 
		
	End Function
	
	Private Function cmdCSLW(ByVal hhON As String, ByVal nnON As String, ByVal WdayON As String, ByVal MMON As String, ByVal WKON As String, ByVal Time As String, ByVal hhOFF As String, ByVal nnOFF As String, ByVal WdayOFF As String, ByVal MMOFF As String, ByVal WKOFF As String, ByVal dum As String, Optional ByVal CallingFormName As String = "", Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
		
		Dim RET_CMD As String
		Dim tempString As String
		Dim Retcode As Boolean
		Dim RET_CMDW As String
		Dim th As System.Threading.Thread
		On Error GoTo ErrorType
		
		If CallingFormName = "TCPIP" Then
			
			TxMessage = ""
			RET_CMD = ""
			' The TCPIP frame carries the same two command forms as the serial one, wrapped in the
			' destination header and "*!".
			If dum = "01" Then
				TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & "=CSL" & "*!"
			Else
				TxMessage = "C*SNG" & DeviceDestination & CharUsedForComm & ">CSL" & hhON & nnON & WdayON & MMON & WKON & Time & hhOFF & nnOFF & WdayOFF & MMOFF & WKOFF & dum & "*!"
			End If
			
			RxON = True
			Call WriteSerial(CallingFormName)
			th = New System.Threading.Thread(AddressOf ricevi)
			th.Start("*!" & vbCrLf)
			While RxON
				System.Windows.Forms.Application.DoEvents()
				System.Threading.Thread.Sleep(200)
			End While
			If Not ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) Then
				GoTo ErrorType
			End If
			tempString = RxMessage
			Retcode = False
			If dum = "01" Then
				If InStr(tempString, "=" & "*!" & vbCrLf) > 0 Then
					Retcode = True
				Else
					Retcode = False
				End If
			Else
				' Only the short acknowledgement is searched, so the destination header is not
				' checked on this route.
				If InStr(tempString, ">" & "*!" & vbCrLf) > 0 Then
					Retcode = True
				Else
					Retcode = False
				End If
			End If
			If Retcode Then
				RET_CMDW = "CSLWOK"
			Else
				RET_CMDW = "CSLWKO"
			End If
			cmdCSLW = RET_CMDW
			RxMessage = ""
			Exit Function
			
		Else
			
			TxMessage = ""
			RET_CMD = ""
			If dum = "01" Then
				TxMessage = CharUsedForComm & "=CSL"
			Else
				TxMessage = CharUsedForComm & ">CSL" & hhON & nnON & WdayON & MMON & WKON & Time & hhOFF & nnOFF & WdayOFF & MMOFF & WKOFF & dum
			End If
			Call WriteSerial(CallingFormName)
			If Not ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) Then
				GoTo ErrorType
			End If
			tempString = RxMessage
			Retcode = False
			If dum = "01" Then
				If InStr(tempString, "=" & "*!" & vbCrLf) > 0 Then
					Retcode = True
				Else
					Retcode = False
				End If
			Else
				If InStr(tempString, ">" & "*!" & vbCrLf) > 0 Then
					Retcode = True
				Else
					Retcode = False
				End If
			End If
			If Retcode Then
				RET_CMDW = "CSLWOK"
			Else
				RET_CMDW = "CSLWKO"
			End If
			cmdCSLW = RET_CMDW
			RxMessage = ""
			Exit Function
			
		End If
		
ErrorType: 
		
	End Function
	
	Private Function cmdCSLWRemote(ByVal hhON As String, ByVal nnON As String, ByVal WdayON As String, ByVal MMON As String, ByVal WKON As String, ByVal Time As String, ByVal hhOFF As String, ByVal nnOFF As String, ByVal WdayOFF As String, ByVal MMOFF As String, ByVal WKOFF As String, ByVal dum As String, Optional ByVal FromScheduling As Boolean = False, Optional ByVal CallingFormName As String = "") As String
		
		Dim RET_CMD As String
		Dim tempString As String
		Dim Retcode As Boolean
		Dim RET_CMDW As String
		
		Dim L1 As Integer
		Dim L2 As Integer
		
		Dim L1a As String
		Dim iAttempt As Long
		
		Dim iTmt As Integer
		On Error GoTo ErrorType
		
		Retcode = False
		
		If FromScheduling Then
			iTmt = 6
		Else
			iTmt = 3
		End If
		
		For iAttempt = 0 To 5 Step 1
			
			TxMessageOUT = ""
			RET_CMD = ""
			If dum = "01" Then
				TxMessageOUT = CharUsedForComm & "=CSL"
			Else
				TxMessageOUT = CharUsedForComm & ">CSL" & hhON & nnON & WdayON & MMON & WKON & Time & hhOFF & nnOFF & WdayOFF & MMOFF & WKOFF & dum
			End If
			Call WriteModemGSM(TxMessageOUT & vbCrLf, CallingFormName)
			If Not ReadModemGSM(iTmt, False, CallingFormName, 0, "*!" & vbCrLf) Then
				If FromScheduling Then
					
					RxMessageOUT = ""
				Else
					GoTo ErrorType
				End If
			Else
				
				' Here the reply is judged inside the loop. It counts as good when it starts with
				' the same five-character echo that was sent, "=CSL" or ">CSL" after
				' CharUsedForComm.
				tempString = RxMessageOUT
				Retcode = False
				If dum = "01" Then
					If Mid(tempString, 1, 5) = CharUsedForComm & "=CSL" Then
						Retcode = True
					Else
						Retcode = False
					End If
				Else
					If Mid(tempString, 1, 5) = CharUsedForComm & ">CSL" Then
						Retcode = True
					Else
						Retcode = False
					End If
				End If
				
				If Retcode Then
					' On success the buffer is cut to start five characters after the first "CSL".
					' If "CSL" is at position 2, the kept text starts at position 7.
					RxMessageOUT = Mid(RxMessageOUT, InStr(1, RxMessageOUT, "CSL") + 5)
					Exit For
				Else
				End If
				
			End If
			
		Next 
		
		
		tempString = RxMessageOUT
		' Retcode keeps the result of the last attempt only. Failing all six attempts on the
		' scheduled path leaves it False and returns "", never "CSLWKO".
		If Retcode Then
			
			' After the cut, the reply still needs a CRLF beyond character 8 before "CSLWOK" is
			' returned.
			L1 = 7
			L2 = InStr(L1 + 1, tempString, vbCr & vbLf)
			
			If L2 > 0 Then
				cmdCSLWRemote = "CSLWOK"
			Else
				cmdCSLWRemote = ""
			End If
		Else
			cmdCSLWRemote = ""
		End If
		RxMessageOUT = ""
		Exit Function
ErrorType: 
	End Function
	
	'Read Way
	Private Function cmdWAYOLD(ByVal Num As String, Optional ByVal CallingFormName As String = "") As String
		
		Dim POS1, POS2 As Integer
		Dim RET_CMD As String
		Dim tempString As String
		Dim L1 As String
		On Error GoTo ErrorType
		
		TxMessage = ""
		RET_CMD = ""
		' Right("000" & Num, 3) always sends three digits. "7" becomes "007", while "1234" keeps
		' only its last three characters, "234".
		TxMessage = CharUsedForComm & "<WAY" & Right("000" & Num, 3)
		Call WriteSerial(CallingFormName)
		If Not ReadSerial(False, CallingFormName, 0, "*!" & vbCrLf) Then
			GoTo ErrorType
		End If
		tempString = RxMessage
		If Mid(tempString, 1, 4) = "WAY:" Then
			POS1 = InStr(tempString, ":")
			POS2 = InStr(POS1 + 1, tempString, vbCr & vbLf)
			If POS2 > 0 Then
				L1 = Mid(tempString, POS1 + 1)
				' Unlike the GD and CSL readers, the result is prefixed with CharUsedForComm and
				' "<WAY,". Callers splitting on commas must allow for that.
				cmdWAYOLD = CharUsedForComm & "<WAY," & Trim(L1)
			Else
				cmdWAYOLD = ""
			End If
		Else
			cmdWAYOLD = ""
		End If
		RxMessage = ""
		Exit Function
		
' A read failure jumps here with RxMessage left uncleared and the result left as Nothing.
ErrorType: 
		
	End Function
	
End Class
