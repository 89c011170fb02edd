' Reads and writes a device's low-battery mode, battery and panic alert flags and alert
' phone-number slots by sending short text commands through the cmd helpers and checking the fixed
' prefix of each reply. Every method uses the class-level Busy flag as a one-at-a-time guard: it
' returns its default value at once if Busy is set, sets Busy while talking to the device, and
' clears it on both the normal and the exception path. Over TCP/IP the destination and source
' arguments are passed on to the helper, while any other CommType sends empty strings instead. The
' two alert setters first call their matching getters, which store the raw settings block in the
' shared strALL or strAIU field. They then write back a block that keeps the parts they do not
' change.
Option Strict Off
Option Explicit On
Partial Public Class NaNoProtocol
	Implements _NaNoProtocol
	
	''' <summary>
	''' Writes one phone-number ID to the "SS" slot list with cmdKFW. The parameter is the ID, or
	''' "E" for zero, followed by three "E" fillers, so 3 gives "3EEE" and 0 gives "EEEE". Returns
	''' True only when the reply starts with "KFWOK", and False when Busy is set, on any other
	''' reply, or on an exception.
	''' </summary>
	Private Function privSetGPRSFailurePhoneNoID(ByVal intPhoneNoID As Integer, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean
		
		Dim strResult As String
		Dim strParam As String
		
		strResult = ""
		privSetGPRSFailurePhoneNoID = False
		
		Try
			'If called by the user from a Button, don't allow if we are busy already
			If Busy = True Then Exit Function
			
			' Set before any device traffic so that another of these methods called while this one
			' runs exits at the guard above and returns its default value.
			Busy = True
			
			If CommType = "TCPIP" Then
				If intPhoneNoID = 0 Then
					strParam = "E"
				Else
					' Option Strict Off lets the Integer be assigned to the String implicitly, so
					' 12 becomes "12" and the parameter grows past four characters.
					strParam = intPhoneNoID
				End If
				
				strParam = strParam & "EEE"
				strResult = cmdKFW("SS", strParam, CommType, DeviceDestination, DeviceSource)
				' Only the first five characters are compared; anything after "KFWOK" is ignored.
				If Mid(strResult, 1, 5) = "KFWOK" Then
					privSetGPRSFailurePhoneNoID = True
				End If
			Else
				If intPhoneNoID = 0 Then
					strParam = "E"
				Else
					strParam = intPhoneNoID
				End If
				
				strParam = strParam & "EEE"
				' Non-TCP/IP links ignore the destination and source arguments and pass empty
				' strings.
				strResult = cmdKFW("SS", strParam, CommType, "", "")
				If Mid(strResult, 1, 5) = "KFWOK" Then
					privSetGPRSFailurePhoneNoID = True
				End If
			End If
			
			' Busy is cleared here and again in the Catch so that an exception never leaves every
			' later call refused at the guard.
			Busy = False
		Catch excep As System.Exception
			Busy = False
			' Errors are shown only when boolShowError is set; otherwise the exception is
			' swallowed and the result keeps its default value.
			If boolShowError = True Then
				MsgBox(excep.Message)
			End If
		End Try
	End Function
	
	''' <summary>
	''' Returns "ON" or "OFF" from the LBA reply and "ERROR" when the reply lacks the "LBA," prefix.
	''' It returns "" when Busy was set or an exception occurred, so callers can tell a busy refusal
	''' apart from a device error.
	''' </summary>
	Private Function privGetLowBatteryMode() As String
		
		Dim strResult As String
		strResult = ""
		privGetLowBatteryMode = ""
		
		Try
			'If called by the user from a Button, don't allow if we are busy already
			If Busy = True Then Exit Function
			
			Busy = True
			
			strResult = cmdLBA(CommType)
			If Mid(strResult, 1, 4) = "LBA," Then
				
				
				' Only the sixth character decides the mode, and any value other than "1" counts
				' as OFF. For example, "LBA,01" reads as ON, while a reply with no sixth character
				' gives an empty Mid and so OFF.
				Select Case Mid(strResult, 6, 1)
					Case "1"
						privGetLowBatteryMode = "ON"
					Case Else
						privGetLowBatteryMode = "OFF"
				End Select
			Else
				privGetLowBatteryMode = "ERROR"
			End If
			
			Busy = False
		Catch excep As System.Exception
			Busy = False
			If boolShowError = True Then
				MsgBox(excep.Message)
			End If
		End Try
		
	End Function
	
	''' <summary>
	''' Sends the two-character mode "01" or "00" with cmdLBAW and returns True only for a reply
	''' starting with "LBAWOK".
	''' </summary>
	Private Function privSetLowBatteryMode(ByVal boolLowBatteryModeON As Boolean) As Boolean
		
		Dim strResult As String
		Dim strNewMode As String
		
		strResult = ""
		privSetLowBatteryMode = False
		
		Try
			'If called by the user from a Button, don't allow if we are busy already
			If Busy = True Then Exit Function
			
			Busy = True
			
			If boolLowBatteryModeON = True Then
				' Mode '1' means low battery mode ON.
				strNewMode = "01"
			Else
				strNewMode = "00"
			End If
			
			strResult = cmdLBAW(strNewMode, CommType)
			
			If Mid(strResult, 1, 6) = "LBAWOK" Then
				privSetLowBatteryMode = True
			End If
			
			Busy = False
		Catch excep As System.Exception
			Busy = False
			If boolShowError = True Then
				MsgBox(excep.Message)
			End If
		End Try
		
	End Function
	
	''' <summary>
	''' Queries the alert block with cmdAAL and returns the SMS and GPRS low-battery states as one
	''' comma-joined text, such as "SMS LOW BATTERY ALERT ON,GPRS LOW BATTERY ALERT OFF". A reply
	''' without the "AAL" prefix gives "ERROR". As a side effect it stores reply characters 5 to 12
	''' in strALL, which privSetBatteryAlertSettings reads right after calling this method.
	''' </summary>
	Private Function privGetBatteryAlertSettings(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
		
		Dim strResult As String
		Dim boolGPRSLowBatteryAlert As Boolean
		Dim boolSMSLowBatteryAlert As Boolean
		Dim strLowBatteryAlertSMS As String
		Dim strLowBatteryAlertGPRS As String
		Dim strEmptyBatteryAlertSMS As String
		Dim strEmptyBatteryAlertGPRS As String
		
		strResult = ""
		boolGPRSLowBatteryAlert = False
		boolSMSLowBatteryAlert = False
		strLowBatteryAlertSMS = ""
		strLowBatteryAlertGPRS = ""
		strEmptyBatteryAlertSMS = ""
		strEmptyBatteryAlertGPRS = ""
		
		privGetBatteryAlertSettings = ""
		
		Try
			'If called by the user from a Button, don't allow if we are busy already
			If Busy = True Then Exit Function
			
			Busy = True
			
			If CommType = "TCPIP" Then
				strResult = cmdAAL(CommType, DeviceDestination, DeviceSource)
				If Mid(strResult, 1, 3) = "AAL" Then
					
					' strALL covers reply positions 5 to 12, so the reply positions 9, 11 and 12
					' tested below are strALL characters 5, 7 and 8. A shorter reply leaves strALL
					' shorter.
					strALL = Mid(strResult, 5, 8)
					
					If Mid(strResult, 12, 1) = "1" Then
						boolSMSLowBatteryAlert = True
						strLowBatteryAlertSMS = "SMS LOW BATTERY ALERT ON"
					Else
						boolSMSLowBatteryAlert = False
						strLowBatteryAlertSMS = "SMS LOW BATTERY ALERT OFF"
					End If
					
					If Mid(strResult, 11, 1) = "1" Then
						boolGPRSLowBatteryAlert = True
						strLowBatteryAlertGPRS = "GPRS LOW BATTERY ALERT ON"
					Else
						boolGPRSLowBatteryAlert = False
						strLowBatteryAlertGPRS = "GPRS LOW BATTERY ALERT OFF"
					End If
					
					' TAGSIZE is used as a character position here, so this test follows whatever
					' value that constant holds.
					If Mid(strResult, TAGSIZE, 1) = "1" Then
						strEmptyBatteryAlertSMS = "SMS EMPTY BATTERY ALERT ON"
					Else
						strEmptyBatteryAlertSMS = "SMS EMPTY BATTERY ALERT OFF"
					End If
					
					If Mid(strResult, 9, 1) = "1" Then
						strEmptyBatteryAlertGPRS = "GPRS EMPTY BATTERY ALERT ON"
					Else
						strEmptyBatteryAlertGPRS = "GPRS EMPTY BATTERY ALERT OFF"
					End If
					
					' The empty-battery texts are forced to OFF here, but neither they nor the
					' Boolean flags appear in the returned string. Only strALL and the two
					' low-battery texts are passed on.
					If boolSMSLowBatteryAlert = False And boolGPRSLowBatteryAlert = False Then
						''''  No low battery alert is on.
						''''  So just ignore a possible EmptyBatteryAlert,
						''''  since these don't make sense without low battery alerts.
						strEmptyBatteryAlertSMS = "SMS EMPTY BATTERY ALERT OFF"
						strEmptyBatteryAlertGPRS = "GPRS EMPTY BATTERY ALERT OFF"
					End If
					
					privGetBatteryAlertSettings = strLowBatteryAlertSMS & "," & strLowBatteryAlertGPRS
					
				Else
					privGetBatteryAlertSettings = "ERROR"
				End If
			Else
				' Same parsing as the TCP/IP branch, but the destination and source arguments are
				' replaced by empty strings.
				strResult = cmdAAL(CommType, "", "")
				If Mid(strResult, 1, 3) = "AAL" Then
					
					strALL = Mid(strResult, 5, 8)
					
					If Mid(strResult, 12, 1) = "1" Then
						boolSMSLowBatteryAlert = True
						strLowBatteryAlertSMS = "SMS LOW BATTERY ALERT ON"
					Else
						boolSMSLowBatteryAlert = False
						strLowBatteryAlertSMS = "SMS LOW BATTERY ALERT OFF"
					End If
					
					If Mid(strResult, 11, 1) = "1" Then
						boolGPRSLowBatteryAlert = True
						strLowBatteryAlertGPRS = "GPRS LOW BATTERY ALERT ON"
					Else
						boolGPRSLowBatteryAlert = False
						strLowBatteryAlertGPRS = "GPRS LOW BATTERY ALERT OFF"
					End If
					
					If Mid(strResult, TAGSIZE, 1) = "1" Then
						strEmptyBatteryAlertSMS = "SMS EMPTY BATTERY ALERT ON"
					Else
						strEmptyBatteryAlertSMS = "SMS EMPTY BATTERY ALERT OFF"
					End If
					
					If Mid(strResult, 9, 1) = "1" Then
						strEmptyBatteryAlertGPRS = "GPRS EMPTY BATTERY ALERT ON"
					Else
						strEmptyBatteryAlertGPRS = "GPRS EMPTY BATTERY ALERT OFF"
					End If
					
					If boolSMSLowBatteryAlert = False And boolGPRSLowBatteryAlert = False Then
						''''  No low battery alert is on.
						''''  So just ignore a possible EmptyBatteryAlert,
						''''  since these don't make sense without low battery alerts.
						strEmptyBatteryAlertSMS = "SMS EMPTY BATTERY ALERT OFF"
						strEmptyBatteryAlertGPRS = "GPRS EMPTY BATTERY ALERT OFF"
					End If
					
					privGetBatteryAlertSettings = strLowBatteryAlertSMS & "," & strLowBatteryAlertGPRS
					
				Else
					privGetBatteryAlertSettings = "ERROR"
				End If
			End If
			Busy = False
		Catch excep As System.Exception
			Busy = False
			If boolShowError = True Then
				MsgBox(excep.Message)
			End If
		End Try
		
	End Function
	
	''' <summary>
	''' Writes the SMS and GPRS low-battery flags with cmdAALW as four two-character fields. The
	''' first two fields are copied from the current device block, so the method must first read
	''' that block through privGetBatteryAlertSettings. If that read fails or is refused, the method
	''' returns False without sending anything.
	''' </summary>
	Private Function privSetBatteryAlertSettings(ByVal boolSMSLowBatteryAlertON As Boolean, ByVal boolGPRSLowBatteryAlertON As Boolean, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean
		
		Dim strResult As String
		Dim strNewSMSAlertLow As String
		Dim strNewGPRSAlertLow As String
		Dim strNewSMSAlertEmpty As String
		Dim strNewGPRSAlertEmpty As String
		Dim strDummy As String
		
		strResult = ""
		strNewSMSAlertLow = ""
		strNewGPRSAlertLow = ""
		strNewSMSAlertEmpty = ""
		strNewGPRSAlertEmpty = ""
		strDummy = ""
		
		privSetBatteryAlertSettings = False
		
		
		Try
			'If called by the user from a Button, don't allow if we are busy already
			If Busy = True Then Exit Function
			
			Busy = True
			
			If CommType = "TCPIP" Then
				
				''''  We have no Empty battery alert, so we have to 0 them
				strNewSMSAlertEmpty = ""
				' The third field is always "00", which clears the value the getter reads at reply
				' position 9 (strALL character 5).
				strNewSMSAlertEmpty = strNewSMSAlertEmpty & "0"
				strNewSMSAlertEmpty = strNewSMSAlertEmpty & "0"
				
				strNewGPRSAlertEmpty = ""
				' The fourth field puts the GPRS flag before the SMS flag, matching reply
				' positions 11 and 12, which the getter reads as GPRS and SMS. For example, SMS on
				' with GPRS off gives "01".
				If boolGPRSLowBatteryAlertON = True Then
					strNewGPRSAlertEmpty = strNewGPRSAlertEmpty & "1"
				Else
					strNewGPRSAlertEmpty = strNewGPRSAlertEmpty & "0"
				End If
				
				If boolSMSLowBatteryAlertON = True Then
					strNewGPRSAlertEmpty = strNewGPRSAlertEmpty & "1"
				Else
					strNewGPRSAlertEmpty = strNewGPRSAlertEmpty & "0"
				End If
				
				' Busy must be cleared for the nested getter, which would otherwise exit at its
				' guard with "" and send this method down the failure branch. It is set again
				' straight afterwards so the write stays guarded.
				Busy = False
				strDummy = privGetBatteryAlertSettings(DeviceDestination, DeviceSource)
				Busy = True
				' A failed or refused read sends nothing and leaves the result False; DoEvents
				' only lets pending window messages run.
				If strDummy = "ERROR" OrElse strDummy = "" Then
					System.Windows.Forms.Application.DoEvents()
				Else
					' strALL characters 1-2 and 3-4 are passed back unchanged, so the write keeps
					' those device fields as they were read.
					strNewSMSAlertLow = Mid(strALL, 1, 2)
					strNewGPRSAlertLow = Mid(strALL, 3, 2)
					
					
					strResult = cmdAALW(strNewSMSAlertLow, strNewGPRSAlertLow, strNewSMSAlertEmpty, strNewGPRSAlertEmpty, CommType, DeviceDestination, DeviceSource)
					If Mid(strResult, 1, 6) = "AALWOK" Then
						privSetBatteryAlertSettings = True
					End If
				End If
				
			Else
				''''  We have no Empty battery alert, so we have to 0 them
				strNewSMSAlertEmpty = ""
				strNewSMSAlertEmpty = strNewSMSAlertEmpty & "0"
				strNewSMSAlertEmpty = strNewSMSAlertEmpty & "0"
				
				strNewGPRSAlertEmpty = ""
				If boolGPRSLowBatteryAlertON = True Then
					strNewGPRSAlertEmpty = strNewGPRSAlertEmpty & "1"
				Else
					strNewGPRSAlertEmpty = strNewGPRSAlertEmpty & "0"
				End If
				
				If boolSMSLowBatteryAlertON = True Then
					strNewGPRSAlertEmpty = strNewGPRSAlertEmpty & "1"
				Else
					strNewGPRSAlertEmpty = strNewGPRSAlertEmpty & "0"
				End If
				
				' Same read-modify-write order as the TCP/IP branch, including the Busy release
				' around the nested read, without the routing arguments.
				Busy = False
				strDummy = privGetBatteryAlertSettings("", "")
				Busy = True
				If strDummy = "ERROR" OrElse strDummy = "" Then
					System.Windows.Forms.Application.DoEvents()
				Else
					strNewSMSAlertLow = Mid(strALL, 1, 2)
					strNewGPRSAlertLow = Mid(strALL, 3, 2)
					
					strResult = cmdAALW(strNewSMSAlertLow, strNewGPRSAlertLow, strNewSMSAlertEmpty, strNewGPRSAlertEmpty, CommType, "", "")
					If Mid(strResult, 1, 6) = "AALWOK" Then
						privSetBatteryAlertSettings = True
					End If
				End If
			End If
			Busy = False
			
		Catch excep As System.Exception
			Busy = False
			If boolShowError = True Then
				MsgBox(excep.Message)
			End If
		End Try
		
	End Function
	
	''' <summary>
	''' Reads the four "BS" phone-number slots with cmdKF and returns them as four comma-separated
	''' single characters, or "ERROR" when the "KF," prefix is missing. Each slot is one of reply
	''' characters 4 to 7. A slot that is not numeric reads as "0", whether it holds the "E" the
	''' setters write for an empty slot or is missing because the reply is short. For example,
	''' "KF,2E1E" gives "2,0,1,0".
	''' </summary>
	Private Function privGetBatteryAlertSMSPhoneNoID(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
		Dim strResult As String
		Dim strNachricht As String
		
		strResult = ""
		strNachricht = ""
		privGetBatteryAlertSMSPhoneNoID = ""
		
		Try
			'If called by the user from a Button, don't allow if we are busy already
			If Busy = True Then Exit Function
			
			Busy = True
			
			If CommType = "TCPIP" Then
				strResult = cmdKF("BS", CommType, DeviceDestination, DeviceSource)
				If Mid(strResult, 1, 3) = "KF," Then
					
					If IsNumeric(Mid(strResult, 4, 1)) = True Then
						strNachricht = Mid(strResult, 4, 1) & ","
					Else
						strNachricht = "0" & ","
					End If
					If IsNumeric(Mid(strResult, 5, 1)) = True Then
						strNachricht = strNachricht & Mid(strResult, 5, 1) & ","
					Else
						strNachricht = strNachricht & "0" & ","
					End If
					If IsNumeric(Mid(strResult, 6, 1)) = True Then
						strNachricht = strNachricht & Mid(strResult, 6, 1) & ","
					Else
						strNachricht = strNachricht & "0" & ","
					End If
					If IsNumeric(Mid(strResult, 7, 1)) = True Then
						' The last slot gets no trailing comma, so the result always holds exactly
						' four comma-separated values.
						strNachricht = strNachricht & Mid(strResult, 7, 1)
					Else
						strNachricht = strNachricht & "0"
					End If
					
					privGetBatteryAlertSMSPhoneNoID = strNachricht
				Else
					privGetBatteryAlertSMSPhoneNoID = "ERROR"
				End If
			Else
				strResult = cmdKF("BS", CommType, "", "")
				If Mid(strResult, 1, 3) = "KF," Then
					
					If IsNumeric(Mid(strResult, 4, 1)) = True Then
						strNachricht = Mid(strResult, 4, 1) & ","
					Else
						strNachricht = "0" & ","
					End If
					If IsNumeric(Mid(strResult, 5, 1)) = True Then
						strNachricht = strNachricht & Mid(strResult, 5, 1) & ","
					Else
						strNachricht = strNachricht & "0" & ","
					End If
					If IsNumeric(Mid(strResult, 6, 1)) = True Then
						strNachricht = strNachricht & Mid(strResult, 6, 1) & ","
					Else
						strNachricht = strNachricht & "0" & ","
					End If
					If IsNumeric(Mid(strResult, 7, 1)) = True Then
						strNachricht = strNachricht & Mid(strResult, 7, 1)
					Else
						strNachricht = strNachricht & "0"
					End If
					
					privGetBatteryAlertSMSPhoneNoID = strNachricht
				Else
					privGetBatteryAlertSMSPhoneNoID = "ERROR"
				End If
			End If
			
			Busy = False
		Catch excep As System.Exception
			Busy = False
			If boolShowError = True Then
				MsgBox(excep.Message)
			End If
		End Try
		
	End Function
	
	''' <summary>
	''' Encodes four phone-number IDs for the "BS" slots, writing "E" for each zero. For example, 2,
	''' 0, 1, 0 become "2E1E", which privGetBatteryAlertSMSPhoneNoID reads back as "2,0,1,0".
	''' Returns True only for a reply starting with "KFWOK".
	''' </summary>
	Private Function privSetBatteryAlertSMSPhoneNoID(ByVal intPhoneNoID_1 As Integer, ByVal intPhoneNoID_2 As Integer, ByVal intPhoneNoID_3 As Integer, ByVal intPhoneNoID_4 As Integer, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean
		
		Dim strResult As String
		Dim strParam As String
		
		strResult = ""
		privSetBatteryAlertSMSPhoneNoID = False
		
		Try
			'If called by the user from a Button, don't allow if we are busy already
			If Busy = True Then Exit Function
			
			Busy = True
			
			If intPhoneNoID_1 = 0 Then
				strParam = "E"
			Else
				' The implicit Integer-to-String conversion means an ID of two or more digits adds
				' that many characters, while the matching getter reads exactly one character per
				' slot.
				strParam = intPhoneNoID_1
			End If
			
			If intPhoneNoID_2 = 0 Then
				strParam = strParam & "E"
			Else
				strParam = strParam & intPhoneNoID_2
			End If
			
			If intPhoneNoID_3 = 0 Then
				strParam = strParam & "E"
			Else
				strParam = strParam & intPhoneNoID_3
			End If
			
			If intPhoneNoID_4 = 0 Then
				strParam = strParam & "E"
			Else
				strParam = strParam & intPhoneNoID_4
			End If
			
			
			If CommType = "TCPIP" Then
				strResult = cmdKFW("BS", strParam, CommType, DeviceDestination, DeviceSource)
				
				If Mid(strResult, 1, 5) = "KFWOK" Then
					privSetBatteryAlertSMSPhoneNoID = True
				End If
			Else
				strResult = cmdKFW("BS", strParam, CommType, "", "")
				
				If Mid(strResult, 1, 5) = "KFWOK" Then
					privSetBatteryAlertSMSPhoneNoID = True
				End If
			End If
			
			Busy = False
		Catch excep As System.Exception
			Busy = False
			If boolShowError = True Then
				MsgBox(excep.Message)
			End If
		End Try
		
	End Function
	
	''' <summary>
	''' Reads the AIU block and stores reply characters 5 to 12 in strAIU for
	''' privSetGPRSPanicAlertSettings. Returns "GPRS PANIC ALERT ON" only when reply position 9
	''' (strAIU character 5) is "1"; any other value gives OFF, and a reply without the "AIU" prefix
	''' gives "ERROR".
	''' </summary>
	Private Function privGetGPRSPanicAlertSettings(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
		
		Dim strResult As String
		Dim strPanicAlertGPRS As String
		
		strResult = ""
		strPanicAlertGPRS = ""
		
		privGetGPRSPanicAlertSettings = ""
		
		Try
			'If called by the user from a Button, don't allow if we are busy already
			If Busy = True Then Exit Function
			
			Busy = True
			
			If CommType = "TCPIP" Then
				strResult = cmdAIU(CommType, DeviceDestination, DeviceSource)
				If Mid(strResult, 1, 3) = "AIU" Then
					
					strAIU = Mid(strResult, 5, 8)
					
					If Mid(strResult, 9, 1) = "1" Then
						strPanicAlertGPRS = "GPRS PANIC ALERT ON"
					Else
						strPanicAlertGPRS = "GPRS PANIC ALERT OFF"
					End If
					
					privGetGPRSPanicAlertSettings = strPanicAlertGPRS
				Else
					privGetGPRSPanicAlertSettings = "ERROR"
				End If
			Else
				strResult = cmdAIU(CommType, "", "")
				If Mid(strResult, 1, 3) = "AIU" Then
					
					strAIU = Mid(strResult, 5, 8)
					
					If Mid(strResult, 9, 1) = "1" Then
						strPanicAlertGPRS = "GPRS PANIC ALERT ON"
					Else
						strPanicAlertGPRS = "GPRS PANIC ALERT OFF"
					End If
					
					privGetGPRSPanicAlertSettings = strPanicAlertGPRS
				Else
					privGetGPRSPanicAlertSettings = "ERROR"
				End If
			End If
			Busy = False
		Catch excep As System.Exception
			Busy = False
			If boolShowError = True Then
				MsgBox(excep.Message)
			End If
		End Try
		
	End Function
	
	''' <summary>
	''' Performs a read-modify-write of the AIU block. It refreshes strAIU through the getter, then
	''' sends strAIU characters 1 to 4 unchanged as the first argument. The second argument is the
	''' new flag in place of strAIU character 5, followed by the kept characters 6 onward.
	''' </summary>
	Private Function privSetGPRSPanicAlertSettings(ByVal boolGPRSPanicAlertON As Boolean, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean
		
		Dim strResult As String
		Dim strNewEMPTYBatteryAlertGPRSFirstByte As String
		Dim strSMSPhoneNoID_PanicAlert As String
		Dim strDummy As String
		
		strResult = ""
		strSMSPhoneNoID_PanicAlert = ""
		strDummy = ""
		privSetGPRSPanicAlertSettings = False
		
		Try
			'If called by the user from a Button, don't allow if we are busy already
			If Busy = True Then Exit Function
			
			Busy = True
			
			If boolGPRSPanicAlertON = True Then
				strNewEMPTYBatteryAlertGPRSFirstByte = "1"
			Else
				strNewEMPTYBatteryAlertGPRSFirstByte = "0"
			End If
			
			If CommType = "TCPIP" Then
				' Busy is dropped only for the nested read, for the same reason as in
				' privSetBatteryAlertSettings; a read refused at the guard would return "" and
				' nothing would be sent.
				Busy = False
				strDummy = privGetGPRSPanicAlertSettings(DeviceDestination, DeviceSource)
				Busy = True
				If strDummy = "ERROR" OrElse strDummy = "" Then
					System.Windows.Forms.Application.DoEvents()
				Else
					strSMSPhoneNoID_PanicAlert = Mid(strAIU, 1, 4)
					' For example, with strAIU "1E2E0110" and the flag on, the arguments become
					' "1E2E" and "1" & "110" = "1110".
					strNewEMPTYBatteryAlertGPRSFirstByte = strNewEMPTYBatteryAlertGPRSFirstByte & Mid(strAIU, 6)
					
					strResult = cmdAIUW(strSMSPhoneNoID_PanicAlert, strNewEMPTYBatteryAlertGPRSFirstByte, CommType, DeviceDestination, DeviceSource)
					If Mid(strResult, 1, 6) = "AIUWOK" Then
						privSetGPRSPanicAlertSettings = True
					End If
				End If
			Else
				Busy = False
				strDummy = privGetGPRSPanicAlertSettings("", "")
				Busy = True
				If strDummy = "ERROR" OrElse strDummy = "" Then
					System.Windows.Forms.Application.DoEvents()
				Else
					strSMSPhoneNoID_PanicAlert = Mid(strAIU, 1, 4)
					strNewEMPTYBatteryAlertGPRSFirstByte = strNewEMPTYBatteryAlertGPRSFirstByte & Mid(strAIU, 6)
					
					strResult = cmdAIUW(strSMSPhoneNoID_PanicAlert, strNewEMPTYBatteryAlertGPRSFirstByte, CommType, "", "")
					If Mid(strResult, 1, 6) = "AIUWOK" Then
						privSetGPRSPanicAlertSettings = True
					End If
				End If
			End If
			Busy = False
		Catch excep As System.Exception
			Busy = False
			If boolShowError = True Then
				MsgBox(excep.Message)
			End If
		End Try
		
	End Function
	
	''' <summary>
	''' Decodes the "PS" list with the same four-slot rule as privGetBatteryAlertSMSPhoneNoID. Here
	''' the reply is parsed once after the comm-type choice rather than inside each branch.
	''' </summary>
	Private Function privGetPanicAlertSMSPhoneNoID(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
		Dim strResult As String
		Dim strNachricht As String
		
		strResult = ""
		strNachricht = ""
		privGetPanicAlertSMSPhoneNoID = ""
		
		Try
			'If called by the user from a Button, don't allow if we are busy already
			If Busy = True Then Exit Function
			
			Busy = True
			
			If CommType = "TCPIP" Then
				strResult = cmdKF("PS", CommType, DeviceDestination, DeviceSource)
			Else
				strResult = cmdKF("PS", CommType, "", "")
			End If
			If Mid(strResult, 1, 3) = "KF," Then
				
				If IsNumeric(Mid(strResult, 4, 1)) = True Then
					strNachricht = Mid(strResult, 4, 1) & ","
				Else
					strNachricht = "0" & ","
				End If
				If IsNumeric(Mid(strResult, 5, 1)) = True Then
					strNachricht = strNachricht & Mid(strResult, 5, 1) & ","
				Else
					strNachricht = strNachricht & "0" & ","
				End If
				If IsNumeric(Mid(strResult, 6, 1)) = True Then
					strNachricht = strNachricht & Mid(strResult, 6, 1) & ","
				Else
					strNachricht = strNachricht & "0" & ","
				End If
				If IsNumeric(Mid(strResult, 7, 1)) = True Then
					strNachricht = strNachricht & Mid(strResult, 7, 1)
				Else
					strNachricht = strNachricht & "0"
				End If
				
				privGetPanicAlertSMSPhoneNoID = strNachricht
			Else
				privGetPanicAlertSMSPhoneNoID = "ERROR"
			End If
			
			Busy = False
		Catch excep As System.Exception
			Busy = False
			If boolShowError = True Then
				MsgBox(excep.Message)
			End If
		End Try
		
	End Function
	
	''' <summary>
	''' Builds the same four-slot parameter, with "E" for each zero, as
	''' privSetBatteryAlertSMSPhoneNoID, and writes it to the "PS" list that
	''' privGetPanicAlertSMSPhoneNoID reads back.
	''' </summary>
	Private Function privSetPanicAlertSMSPhoneNoID(ByVal intPhoneNoID_1 As Integer, ByVal intPhoneNoID_2 As Integer, ByVal intPhoneNoID_3 As Integer, ByVal intPhoneNoID_4 As Integer, Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As Boolean
		
		Dim strResult As String
		Dim strParam As String
		
		strResult = ""
		privSetPanicAlertSMSPhoneNoID = False
		
		Try
			'If called by the user from a Button, don't allow if we are busy already
			If Busy = True Then Exit Function
			
			Busy = True
			
			If intPhoneNoID_1 = 0 Then
				strParam = "E"
			Else
				strParam = intPhoneNoID_1
			End If
			
			If intPhoneNoID_2 = 0 Then
				strParam = strParam & "E"
			Else
				strParam = strParam & intPhoneNoID_2
			End If
			
			If intPhoneNoID_3 = 0 Then
				strParam = strParam & "E"
			Else
				strParam = strParam & intPhoneNoID_3
			End If
			
			If intPhoneNoID_4 = 0 Then
				strParam = strParam & "E"
			Else
				strParam = strParam & intPhoneNoID_4
			End If
			
			If CommType = "TCPIP" Then
				strResult = cmdKFW("PS", strParam, CommType, DeviceDestination, DeviceSource)
			Else
				strResult = cmdKFW("PS", strParam, CommType, "", "")
			End If
			
			If Mid(strResult, 1, 5) = "KFWOK" Then
				privSetPanicAlertSMSPhoneNoID = True
			End If
			
			Busy = False
		Catch excep As System.Exception
			Busy = False
			If boolShowError = True Then
				MsgBox(excep.Message)
			End If
		End Try
		
	End Function
	
	''' <summary>
	''' Reads the "PV" list with cmdKF and decodes its four slots one character each. Non-numeric or
	''' missing slots become "0", a reply without "KF," gives "ERROR", and a busy exit or an
	''' exception gives "".
	''' </summary>
	Private Function privGetPanicAlertVoiceCallPhoneNoID(Optional ByVal DeviceDestination As String = "", Optional ByVal DeviceSource As String = "") As String
		
		Dim strResult As String
		Dim strNachricht As String
		
		strResult = ""
		strNachricht = ""
		privGetPanicAlertVoiceCallPhoneNoID = ""
		
		Try
			'If called by the user from a Button, don't allow if we are busy already
			If Busy = True Then Exit Function
			
			Busy = True
			
			If CommType = "TCPIP" Then
				strResult = cmdKF("PV", CommType, DeviceDestination, DeviceSource)
			Else
				strResult = cmdKF("PV", CommType, "", "")
			End If
			
			If Mid(strResult, 1, 3) = "KF," Then
				
				If IsNumeric(Mid(strResult, 4, 1)) = True Then
					strNachricht = Mid(strResult, 4, 1) & ","
				Else
					strNachricht = "0" & ","
				End If
				If IsNumeric(Mid(strResult, 5, 1)) = True Then
					strNachricht = strNachricht & Mid(strResult, 5, 1) & ","
				Else
					strNachricht = strNachricht & "0" & ","
				End If
				If IsNumeric(Mid(strResult, 6, 1)) = True Then
					strNachricht = strNachricht & Mid(strResult, 6, 1) & ","
				Else
					strNachricht = strNachricht & "0" & ","
				End If
				If IsNumeric(Mid(strResult, 7, 1)) = True Then
					strNachricht = strNachricht & Mid(strResult, 7, 1)
				Else
					strNachricht = strNachricht & "0"
				End If
				
				privGetPanicAlertVoiceCallPhoneNoID = strNachricht
			Else
				privGetPanicAlertVoiceCallPhoneNoID = "ERROR"
			End If
			
			Busy = False
		Catch excep As System.Exception
			Busy = False
			If boolShowError = True Then
				MsgBox(excep.Message)
			End If
		End Try
		
	End Function
	
End Class
