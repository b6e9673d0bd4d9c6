' Talks to a logging device over a serial port through its text menu, and implements the main
' form's buttons for testing, finding, erasing and configuring it. Every exchange goes through
' SendAndReceive, which opens the port on demand, writes the command and drains whatever arrives
' within the delay set in txtCommDelay. SetToReadyMode caches the device's menu text in
' fsgDeviceMenu. GetLoggingInterval and GetDateTime parse that cached text when called with
' refetch False, and otherwise first ask InitializeDevice for a fresh copy. The button handlers
' share the fbBusy flag so that clicks processed by DoEvents during a transfer cannot start a
' second exchange.
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility

Imports System.IO.Ports

Partial Friend Class frmMain
	Inherits System.Windows.Forms.Form
	
	''' <summary>
	''' Reads the interval text between the "Current Logging Period =" and "minutes" markers into
	''' fsgInterval. With i_bRefetch False, fsgDeviceMenu must already hold a menu. Any failure
	''' message is shown in a box and False is returned.
	''' </summary>
	Function GetLoggingInterval(i_MSComm As System.IO.Ports.SerialPort, Optional i_bRefetch As Boolean = True) As Boolean

		On Error GoTo ErrorHandler
		Dim lPos1 As Short
		Dim lPos2 As Short
		
		Dim bResult As Boolean
		Dim sgMSG As String
		
		bResult = True
		sgMSG = ""
		
		If i_bRefetch Then
			If InitializeDevice(i_MSComm, sgMSG) = False Then
				bResult = False
				If Len(sgMSG) = 0 Then sgMSG = "Unable to determine current Logging Interval. Expected prompt was not returned"
			End If
		End If
		
		If bResult Then
			
			' Cleared first so that a failed parse leaves fsgInterval empty rather than holding
			' the previous value.
			fsgInterval = ""
			' Worked example: for a menu containing "Current Logging Period = 15 minutes", lPos1
			' moves to just past the "=" and the Mid call yields " 15 ". Trim then leaves "15".
			lPos1 = InStr(fsgDeviceMenu, "Current Logging Period =")
			If lPos1 > 0 Then
				lPos1 = lPos1 + Len("Current Logging Period =")
				lPos2 = InStr(lPos1, fsgDeviceMenu, "minutes")
				If lPos2 > 0 Then
					fsgInterval = Trim(Mid(fsgDeviceMenu, lPos1, lPos2 - lPos1))
					bResult = True
				Else
					bResult = False
					sgMSG = "Unable to determine Logging Interval - ""minutes"" marker was not found"
				End If
			Else
				bResult = False
				sgMSG = "Unable to determine Logging Interval - ""Current Logging Period"" marker was not found"
			End If
			
		End If
		
		If Len(sgMSG) > 0 Then
			MsgBox(sgMSG, MsgBoxStyle.Information, Me.Text)
		End If
		
		GetLoggingInterval = bResult
		
		Exit Function
		
ErrorHandler: 
		gnErrWhere("GetLoggingInterval()")
		GetLoggingInterval = False
		Exit Function
		Resume 
	End Function
	
	''' <summary>
	''' Parses the device clock from the cached or refetched menu. When parsing fails or an error is
	''' raised, the Date is never assigned and the caller receives the default Date value.
	''' </summary>
	Function GetDateTime(i_MSComm As System.IO.Ports.SerialPort, Optional i_bRefetch As Boolean = True) As Date
		
		On Error GoTo ErrorHandler
		Dim bResult As Boolean
		Dim sgDateTime As String
		Dim lPos As Short
		
		Dim sgMSG As String
		
		bResult = True
		sgMSG = ""
		
		If i_bRefetch Then
			If InitializeDevice(i_MSComm, sgMSG) = False Then
				bResult = False
				If Len(sgMSG) = 0 Then sgMSG = "Unable to determine the current device Date and Time. Expected prompt was not returned"
			End If
		End If
		
		If bResult Then
			lPos = InStr(fsgDeviceMenu, "Current system clock YY/MM/DD HH:MM:SS = ")
			If lPos > 0 Then
				' Takes 17 characters laid out as YY/MM/DD HH:MM:SS. Year, month, day, hour,
				' minute and second come from positions 1, 4, 7, 10, 13 and 16, each two digits
				' wide, and the separators occupy the positions in between.
				sgDateTime = Mid(fsgDeviceMenu, lPos + Len("Current system clock YY/MM/DD HH:MM:SS = "), 17)
				' The device gives only a two-digit year, so the first two digits of the
				' computer's current four-digit year are prepended to form the century.
				GetDateTime = New Date(CInt(Mid(CStr(DatePart(DateInterval.Year, Now)), 1, 2) & Mid(sgDateTime, 1, 2)), CInt(Mid(sgDateTime, 4, 2)), CInt(Mid(sgDateTime, 7, 2)), CInt(Mid(sgDateTime, 10, 2)), CInt(Mid(sgDateTime, 13, 2)), CInt(Mid(sgDateTime, 16, 2)))
			Else
				bResult = False
				sgMSG = "Unable to determine the current device Date and Time - ""Current system clock"" marker was not found"
			End If
		End If
		
		If Len(sgMSG) > 0 Then
			MsgBox(sgMSG, MsgBoxStyle.Information, Me.Text)
		End If
		
		Exit Function
		
ErrorHandler: 
		' The cached menu text is passed to the error reporter so that a malformed clock string
		' can be inspected.
		gnErrWhere("GetDateTime()", , fsgDeviceMenu)
		Exit Function
		Resume 
	End Function
	
	''' <summary>
	''' Opens the port if needed, applying txtCommDelay as both read and write timeout in
	''' milliseconds. A non-numeric delay raises an error and lands in the handler, which returns
	''' False.
	''' </summary>
	Function OpenPort(i_MSComm As System.IO.Ports.SerialPort, Optional ByRef io_sgMSG As String = "") As Boolean
		
		
		On Error GoTo ErrorHandler
		
		If (i_MSComm.IsOpen = False) Then
			i_MSComm.ReadTimeout = CInt(txtCommDelay.Text)
			i_MSComm.WriteTimeout = CInt(txtCommDelay.Text)
			i_MSComm.Open()
			If i_MSComm.IsOpen = True Then
				OpenPort = True
			Else
				GoTo ErrorHandler
			End If
		Else
			OpenPort = True
		End If
		
		Exit Function
ErrorHandler: 
		' The message box appears only when the caller explicitly passes Nothing. Callers that
		' omit the argument get the default empty string, so the text is written into the argument
		' instead.
		If io_sgMSG Is Nothing Then
			MsgBox("The PressurrePro device was not found. Please make sure it's properly connected to your PC and try again", MsgBoxStyle.Information, Me.Text)
		Else
			io_sgMSG = "The PressurrePro device was not found. Please make sure it's properly connected to your PC and try again"
		End If
		
		OpenPort = False
		Exit Function
		Resume 
	End Function
	
	''' <summary>
	''' Wakes the device with carriage returns and accepts the reply as the menu only when it
	''' contains the logging-period marker. On success it caches the menu and refreshes the settings
	''' labels from it.
	''' </summary>
	Function SetToReadyMode(i_MSComm As System.IO.Ports.SerialPort, Optional ByRef io_sgMSG As String = "") As Boolean
		
		
		On Error GoTo ErrorHandler
		Dim bResult As Boolean
		Dim sgResult As String
		
		bResult = False
		If OpenPort(i_MSComm, io_sgMSG) Then
			With i_MSComm
				sgResult = SendAndReceive(i_MSComm, ControlChars.Cr)
				' A "Ready." reply means the menu has not been printed yet, so a second carriage
				' return is sent and its reply is the one tested below.
				If InStr(sgResult, "Ready.") > 0 Then
					bResult = True
					sgResult = SendAndReceive(i_MSComm, ControlChars.Cr)
				End If
				If InStr(sgResult, "Current Logging Period =") = 0 Then
					bResult = False
					' Cleared on failure so that later parses cannot read a stale menu.
					fsgDeviceMenu = ""
				Else
					bResult = True
					fsgDeviceMenu = sgResult
					Call GetDeviceSettings(i_MSComm)
				End If
			End With
		Else
			bResult = False
		End If
		
		SetToReadyMode = bResult
		
		Exit Function
		
ErrorHandler: 
		gnErrWhere("SetToReadyMode()")
		SetToReadyMode = False
		Exit Function
		Resume 
	End Function
	
	
	''' <summary>
	''' Writes i_sgCharToSend using fEncoding and logs it. Unless output is ignored, it waits
	''' lInputDelay milliseconds (500 unless txtCommDelay is numeric) and then reads repeatedly
	''' until a read returns nothing and no bytes remain pending. In string mode the trimmed text is
	''' returned. In byte mode the bytes go to farrBuff and an empty string is returned.
	''' </summary>
	Function SendAndReceive(ByRef i_MSComm As System.IO.Ports.SerialPort, i_sgCharToSend As String, Optional i_bReturnString As Boolean = True, Optional i_bIgnoreOutput As Boolean = False) As String
		
		'   Sends a character to the device and retrieves the response
		'
		
		On Error GoTo ErrorHandler
		Dim arrBuff() As Byte
		Dim lIdx As Long
		Dim sgResult As String
		Dim lInputDelay As Integer
		Dim lRetries As Short
		
		lInputDelay = 500
		lRetries = 2
		
		If IsNumeric(txtCommDelay.Text) Then
			lInputDelay = CInt(txtCommDelay.Text)
		End If
		
		sgResult = ""
		If OpenPort(i_MSComm) Then
			i_MSComm.Encoding = fEncoding
			arrBuff = (fEncoding.GetBytes(i_sgCharToSend))
			i_MSComm.Write(arrBuff, 0, arrBuff.Length)
			
			Call WriteToLogOLD(fEncoding.GetBytes(i_sgCharToSend), ">")
			
			If i_bIgnoreOutput = False Then
				
				Call Sleep(lInputDelay)
				
				' With zero bytes pending this is ReDim arrBuff(-1), which gives an empty array.
				' That is why the Read call is guarded by the length test.
				ReDim arrBuff(i_MSComm.BytesToRead - 1)
				If arrBuff.Length > 0 Then i_MSComm.Read(arrBuff, 0, arrBuff.Length)
				
				Call WriteToLogOLD(arrBuff, "<")
				
				If i_bReturnString Then
					' The loop body first consumes the chunk already read and then reads the next
					' one. It ends only when the latest chunk is empty and the port reports
					' nothing waiting.
					Do While Not (arrBuff.Length = 0 And i_MSComm.BytesToRead = 0)
						For lIdx = 0 To UBound(arrBuff)
							' Zero bytes are dropped, and each remaining byte becomes one
							' character through Chr rather than through fEncoding.
							If arrBuff(lIdx) <> 0 Then
								sgResult = sgResult & Chr(arrBuff(lIdx))
							End If
						Next 
						ReDim arrBuff(i_MSComm.BytesToRead - 1)
						If arrBuff.Length > 0 Then i_MSComm.Read(arrBuff, 0, arrBuff.Length)
						Call WriteToLogOLD(arrBuff, "<")
						' DoEvents keeps the form responsive during long transfers. It is also why
						' the handlers guard against re-entry with fbBusy.
						System.Windows.Forms.Application.DoEvents()
						System.Windows.Forms.Application.DoEvents()
					Loop 
					
					If i_MSComm.BytesToRead > 0 And System.Diagnostics.Debugger.IsAttached Then
						Stop
					End If
					
				Else
					' farrBuff is re-created for every byte-mode call, and fBuffSize counts bytes
					' as they are copied. BUFF_SIZE must cover the largest reply, or the copy
					' raises an error and the handler returns an empty string.
					ReDim farrBuff(BUFF_SIZE)
					fBuffSize = 0
					Do While Not (arrBuff.Length = 0 And i_MSComm.BytesToRead = 0)
						For lIdx = 0 To UBound(arrBuff)
							farrBuff(fBuffSize) = arrBuff(lIdx)
							fBuffSize = fBuffSize + 1
						Next 
						
						ReDim arrBuff(i_MSComm.BytesToRead - 1)
						If arrBuff.Length > 0 Then i_MSComm.Read(arrBuff, 0, arrBuff.Length)
						Call WriteToLogOLD(arrBuff, "<")
						System.Windows.Forms.Application.DoEvents()
						System.Windows.Forms.Application.DoEvents()
						
					Loop 
					' After this step fBuffSize holds the index of the last byte rather than the
					' count. For example, 10 bytes received leave 9, and no bytes leave -1.
					fBuffSize = fBuffSize - 1
					
					If i_MSComm.BytesToRead > 0 And System.Diagnostics.Debugger.IsAttached Then
						Stop
					End If
				End If
			End If
		End If
		
		Call WriteToLogOLD(fEncoding.GetBytes(sgResult), "<+")
		
		SendAndReceive = sgResult.Trim()
		
		Exit Function
ErrorHandler: 
		gnErrWhere("SendAndReceive()")
		SendAndReceive = ""
		Exit Function
		Resume 
	End Function
	
	''' <summary>
	''' Computes a bitwise CRC with polynomial &amp;H1021 and initial value 0, feeding each byte
	''' most significant bit first. B2 holds the bit masks 1, 2, 4 … 128.
	''' </summary>
	Function CRC16test(ByRef B() As Byte) As Integer
		
		Dim B2(7) As Object
		Dim iCRC As Integer
		Dim BitNo As Short
		Dim iByte As Short
		Dim msb As Short
		
		For BitNo = 0 To 7
			B2(BitNo) = 2 ^ BitNo
		Next 
		iCRC = &H0
		
		Debug.Print("CRC16Test:")
		For BitNo = 0 To B.Length - 1
			iByte = B(BitNo)
			For msb = 7 To 0 Step -1
				' When the CRC's top bit differs from the current data bit, the polynomial is
				' XORed in after the shift.
				If CBool(((iCRC And &H8000) = &H8000) Xor ((iByte And B2(msb)) = B2(msb))) Then
					' Masking with &H7FFF before doubling keeps the result within 16 bits, so the
					' Integer never grows past &HFFFF.
					iCRC = (iCRC And &H7FFF) * 2
					iCRC = iCRC Xor &H1021
				Else
					iCRC = (iCRC And &H7FFF) * 2
				End If
			Next 
		Next 
		CRC16test = iCRC
		
	End Function
	
	''' <summary>
	''' Fills the three status labels from the menu that SetToReadyMode has just cached. The date
	''' and interval readers are called with refetch False so that they parse that text without
	''' further device traffic.
	''' </summary>
	Sub GetDeviceSettings(i_MSComm As System.IO.Ports.SerialPort)
		
		Dim dDateTime As Date
		
		On Error GoTo ErrorHandler
		
		dDateTime = Nothing
		fsgExtraStatus = GetExtraStatus(i_MSComm, False)
		lblCurrentExtraStatus.Text = "Extra Status is currently " & fsgExtraStatus
		dDateTime = GetDateTime(i_MSComm, False)
		' If GetDateTime fails, it shows its own message and this label displays the default Date
		' value.
		lblCurrentDate.Text = "Current date is " & dDateTime.ToString("g", gNewCulture) & " (click 'Test' to update)"
		Call GetLoggingInterval(i_MSComm, False)
		lblCurrentLoggingInterval.Text = "0-99 minutes. Interval is currently " & fsgInterval & " minutes"
		
		Exit Sub
ErrorHandler: 
		
		Call gnErrWhere("GetDeviceSettings()")
		Exit Sub
		Resume 
	End Sub
	
	''' <summary>
	''' Sends "T", then the computer's current time as twelve yyMMddHHmmss characters, each without
	''' waiting for output and 50 ms apart. It then reads the clock back to verify the change.
	''' i_bSilent suppresses the result box.
	''' </summary>
	Function SetDate(i_MSComm As System.IO.Ports.SerialPort, Optional i_bSilent As Boolean = False) As Boolean
		
		On Error GoTo ErrorHandler
		
		Dim bResult As Boolean
		Dim sgResult As String
		Dim lIdx As Integer
		Dim dCurrentDate As Date
		Dim dNewDate As Date
		Dim lSecondsDiff As Long
		Dim sgNewTime As String
		Dim sgMSG As String
		
		bResult = True
		sgMSG = ""
		
		sgNewTime = VB6.Format(Now, "yyMMddHHmmss")
		sgResult = SendAndReceive(i_MSComm, "T")
		' InStr returns a position, and any nonzero position counts as True here.
		If InStr(sgResult, "Enter YYMMDDHHMMSS") Then
			For lIdx = 1 To Len(sgNewTime)
				Call SendAndReceive(i_MSComm, Mid(sgNewTime, lIdx, 1), True, True)
				Sleep(50)
			Next 
			' The expected date is rebuilt from the exact string that was sent, using the same
			' century rule as GetDateTime.
			dNewDate = New Date(CInt(Mid(CStr(DatePart(DateInterval.Year, Now)), 1, 2) & Mid(sgNewTime, 1, 2)), CInt(Mid(sgNewTime, 3, 2)), CInt(Mid(sgNewTime, 5, 2)), CInt(Mid(sgNewTime, 7, 2)), CInt(Mid(sgNewTime, 9, 2)), CInt(Mid(sgNewTime, 11, 2)))
			
			dCurrentDate = Nothing
			dCurrentDate = GetDateTime(i_MSComm, True)
			' The device must read no earlier than the sent time and at most 30 seconds later. For
			' example, sent 10:00:00 and read 10:00:12 gives a difference of 12 and succeeds; read
			' 10:00:45 gives 45 and fails; any earlier reading fails.
			If dCurrentDate >= dNewDate Then
				lSecondsDiff = DateDiff(DateInterval.Second, dNewDate, dCurrentDate)
				If lSecondsDiff < 0 Or lSecondsDiff > 30 Then
					bResult = False
					sgMSG = "The date and time could not be set"
				Else
					sgMSG = "The date and time was successfully set"
				End If
			Else
				bResult = False
				sgMSG = "The date and time could not be set"
			End If
		Else
			bResult = False
			sgMSG = "The date and time could not be set"
		End If
		
		If Len(sgMSG) > 0 And i_bSilent = False Then
			MsgBox(sgMSG, MsgBoxStyle.Information, Me.Text)
		End If
		
		SetDate = bResult
		
		Exit Function
ErrorHandler: 
		Call gnErrWhere("SetDate()")
		Exit Function
		Resume 
	End Function
	
	''' <summary>
	''' Sends "S" and reports success only when the trimmed reply equals i_sgNewStatus exactly, for
	''' example "On". On mismatch it shows a box.
	''' </summary>
	Function SetExtraStatus(i_MSComm As System.IO.Ports.SerialPort, i_sgNewStatus As String) As Boolean
		
		Dim bResult As Boolean
		Dim sgResult As String
		Dim lRetries As Integer
		Dim sgMSG As String
		
		On Error GoTo ErrorHandler
		
		bResult = False
		sgMSG = ""
		sgResult = ""
		lRetries = 0
		
		sgResult = Trim(SendAndReceive(i_MSComm, "S"))
		
		Do Until lRetries = 2
			If i_sgNewStatus = sgResult Then
				bResult = True
				Exit Do
			End If
			lRetries = lRetries + 1
		Loop 
		If bResult = False Then sgMSG = "Extra Status Storage could not be set to '" & i_sgNewStatus & "'"
		
		If Len(sgMSG) > 0 Then
			MsgBox(sgMSG, MsgBoxStyle.Information, Me.Text)
		End If
		
		SetExtraStatus = bResult
		
		Exit Function
ErrorHandler: 
		gnErrWhere("SetExtraStatus()")
		Exit Function
		Resume 
	End Function
	
	''' <summary>
	''' Sends "E" and confirms with "Y" when the confirmation prompt appears. The reply must be
	''' exactly "Done", which works because SendAndReceive trims it.
	''' </summary>
	Function EraseMemory(i_MSComm As System.IO.Ports.SerialPort) As Boolean
		
		Dim bResult As Boolean
		Dim sgResult As String
		
		On Error GoTo ErrorHandler
		
		bResult = True
		sgResult = ""
		
		sgResult = SendAndReceive(i_MSComm, "E")
		If InStr(sgResult, "Enter Y to confirm erase!") Then
			sgResult = SendAndReceive(i_MSComm, "Y")
			If sgResult <> "Done" Then
				bResult = False
			Else
				' When the resync option is ticked, the overall result becomes that of the silent
				' SetDate, so a clock mismatch after a good erase still returns False.
				If chkSyncDateAfterDownloadOrErase.Checked Then
					bResult = SetDate(i_MSComm, True)
				End If
			End If
		Else
			bResult = False
		End If
		
		EraseMemory = bResult
		
		Exit Function
ErrorHandler: 
		gnErrWhere("EraseMemory()")
		EraseMemory = False
		Exit Function
		Resume 
		
	End Function
	
	''' <summary>
	''' Accepts 1 to 99 from txtInterval, sends "P" and then the two-character value one character
	''' at a time. It verifies the change by refetching the menu. The outcome text goes to io_sgMSG
	''' for the caller to show.
	''' </summary>
	Function SetLoggingInterval(i_MSComm As System.IO.Ports.SerialPort, ByRef io_sgMSG As String) As Boolean
		
		'   Sets the logging interval on a "ready" ZenteNor device
		'
		On Error GoTo ErrorHandler
		
		Dim bResult As Boolean
		Dim lIdx As Integer
		Dim sgResult As String
		Dim sgCurrentInterval As String
		Dim sgNewInterval As String
		
		bResult = True
		
		sgNewInterval = Trim(txtInterval.Text)
		
		' Worked example: "5" passes; "0", "100" and "abc" fail. Because And does not
		' short-circuit, Val also runs on non-numeric text, where it returns 0.
		If IsNumeric(sgNewInterval) And Val(sgNewInterval) > 0 And Val(sgNewInterval) < 100 Then
			
			sgResult = SendAndReceive(i_MSComm, "P")
			If InStr(sgResult, "Enter new period 01-99") Then
				
				sgNewInterval = StrPad(sgNewInterval, "0", 2, True)
				For lIdx = 1 To Len(sgNewInterval)
					Call SendAndReceive(i_MSComm, Mid(sgNewInterval, lIdx, 1), True, True)
				Next 
				
				' Gives the device time to apply the value before the menu is refetched.
				Sleep(500)
				
				' Kept so that fsgInterval can be restored when the read-back value does not
				' match.
				sgCurrentInterval = fsgInterval
				If GetLoggingInterval(i_MSComm) Then
					' The compared value is the padded string that was sent, so the device's menu
					' must show the same digits.
					If fsgInterval = sgNewInterval Then
						io_sgMSG = "The Logging Interval was successfully set"
					Else
						fsgInterval = sgCurrentInterval
						bResult = False
						io_sgMSG = "The Logging Interval could not be set"
					End If
				Else
					' An unverifiable write still returns True, with only the message reporting
					' the doubt.
					io_sgMSG = "The Logging Interval was sent to the device but we were unable to verify if it was correctly set."
				End If
			Else
				bResult = False
				io_sgMSG = "The Logging Interval could not be set"
			End If
		Else
			' Invalid input leaves bResult True; only the message reports the problem.
			io_sgMSG = "Please check the Logging Interval you entered and try again"
		End If
		
		SetLoggingInterval = bResult
		
		Exit Function
ErrorHandler: 
		gnErrWhere("SetLoggingInterval()")
		Exit Function
		Resume 
	End Function
	
	''' <summary>
	''' Opens the vendor web page through the shell's default handler.
	''' </summary>
	Private Sub lnkWWW_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
		Process.Start("www.vendor.example")
	End Sub
	
	''' <summary>
	''' Opens a new mail message through the shell's default mail handler.
	''' </summary>
	Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
		Process.Start("mailto:info@vendor.example?Subject=Enquiry: PressureAgent")
	End Sub
	
	''' <summary>
	''' The port is closed before PortName is changed, because SerialPort rejects renaming an open
	''' port. Errors are ignored, for example when nothing is selected.
	''' </summary>
	Private Sub cboCommPort_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboCommPort.SelectedIndexChanged
		
		On Error Resume Next
		
		SerialPort1.Close()
		SerialPort1.PortName = cboCommPort.Items.Item(cboCommPort.SelectedIndex).ToString
		
	End Sub
	
	''' <summary>
	''' Checks whether the device answers on the selected port and reports the result. A click while
	''' another operation runs only beeps.
	''' </summary>
	Private Sub cmdTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdTest.Click
		Dim sgMSG As String
		On Error GoTo ErrorHandler
		
		sgMSG = ""
		
		If fbBusy = False Then
			fbBusy = True
			
			Call HgON(Me)
			' InitializeDevice may fill sgMSG itself. The generic not-found text is used only when
			' it leaves the message empty.
			If InitializeDevice(SerialPort1, sgMSG) Then
				sgMSG = "ZenteNor device found"
			Else
				If Len(sgMSG) = 0 Then sgMSG = "ZenteNor device NOT found"
			End If
			Call HgOFF(Me)
			
			If Len(sgMSG) > 0 Then
				MsgBox(sgMSG, MsgBoxStyle.Exclamation, Me.Text)
			End If
			
			fbBusy = False
		Else
			Beep()
		End If
		
		Exit Sub
ErrorHandler: 
		Call HgOFF(Me)
		Call gnErrWhere("cmdTest_Click()")
		Exit Sub
		Resume 
	End Sub
	
	''' <summary>
	''' Tries every listed port in turn and stops at the first one where InitializeDevice succeeds.
	''' </summary>
	Private Sub cmdAutoFind_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAutoFind.Click
		Dim sgMSG As String
		Dim iPort As Integer
		Dim iSelected As Integer
		On Error GoTo ErrorHandler
		
		sgMSG = ""
		
		If fbBusy = False Then
			fbBusy = True
			
			Call HgON(Me)
			' Each listed port is selected in turn (which points SerialPort1 at it) until the device answers.
			iSelected = cboCommPort.SelectedIndex
			For iPort = 0 To cboCommPort.Items.Count - 1
				cboCommPort.SelectedIndex = iPort
				If InitializeDevice(SerialPort1) Then
					sgMSG = "ZenteNor device found on " & cboCommPort.Text
					Exit For
				End If
			Next 
			If Len(sgMSG) = 0 Then
				' Restores the user's original choice when no port answered, which also re-points
				' SerialPort1 through the selection handler.
				cboCommPort.SelectedIndex = iSelected
				sgMSG = "ZenteNor device NOT found on any COM port"
			End If
			Call HgOFF(Me)
			
			MsgBox(sgMSG, MsgBoxStyle.Exclamation, Me.Text)
			
			fbBusy = False
		Else
			Beep()
		End If
		
		Exit Sub
ErrorHandler: 
		Call HgOFF(Me)
		Call gnErrWhere("cmdAutoFind_Click()")
		Exit Sub
		Resume 
	End Sub
	
	''' <summary>
	''' Prepares the device and then sets its clock. SetDate shows its own result box, so a success
	''' leads to two messages.
	''' </summary>
	Private Sub cmdSetDate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSetDate.Click
		On Error GoTo ErrorHandler
		
		Dim bResult As Boolean
		Dim sgMSG As String
		
		sgMSG = ""
		
		If fbBusy = False Then
			If Len(cboCommPort.Text) > 0 Then
				fbBusy = True
				
				Call HgON(Me)
				bResult = InitializeDevice(SerialPort1, sgMSG)
				If bResult Then
					bResult = SetDate(SerialPort1)
					If bResult Then
						sgMSG = "The Date was synchronised with your computer clock."
					End If
				End If
				Call HgOFF(Me)
				
				fbBusy = False
			Else
				sgMSG = "Please select a COM Port and try again."
			End If
			
			If Len(sgMSG) > 0 Then
				MsgBox(sgMSG, MsgBoxStyle.Information, Me.Text)
			End If
		Else
			Beep()
		End If
		
		Exit Sub
ErrorHandler: 
		Call HgOFF(Me)
		Call gnErrWhere("cmdSetDate_Click()")
		Exit Sub
		Resume 
	End Sub
	
	''' <summary>
	''' Flips the extra status between "On" and "Off" after confirmation. Because changing it erases
	''' stored data, the erase runs first and the status is set only if the erase succeeds. Any
	''' reply other than On or Off aborts the toggle.
	''' </summary>
	Private Sub cmdToggleExtraStatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdToggleExtraStatus.Click
		
		Dim bResult As Boolean
		Dim bStepOK As Boolean
		Dim sgResult As String
		Dim sgMSG As String
		
		On Error GoTo ErrorHandler
		
		bResult = True
		sgResult = ""
		sgMSG = ""
		
		If fbBusy = False Then
			If Len(cboCommPort.Text) > 0 Then
				fbBusy = True
				
				Call HgON(Me)
				
				sgResult = GetExtraStatus(SerialPort1)
				If sgResult = "On" Then
					sgResult = "Off"
				Else
					If sgResult = "Off" Then
						sgResult = "On"
					Else
						bResult = False
						sgMSG = "Unable to determine the current Extra Status mode"
					End If
				End If
				
				If bResult Then
					If MsgBox("Are you sure you want to set Extra Status to '" & sgResult & "'?" & vbCrLf & vbCrLf & "WARNING! This will erase all data currently stored on the device.", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, Me.Text) = MsgBoxResult.Yes Then
						bStepOK = EraseMemory(SerialPort1)
						If bStepOK = False Then
							bResult = False
							sgMSG = "Problems occurred trying to erase the device's memory"
						Else
							bStepOK = SetExtraStatus(SerialPort1, sgResult)
							If bStepOK Then
								sgMSG = "Extra Status Storage is now '" & sgResult & "'"
								lblCurrentExtraStatus.Text = "Extra Status is currently " & sgResult
							End If
						End If
					End If
				End If
				
				Call HgOFF(Me)
				fbBusy = False
			Else
				sgMSG = "Please select a COM Port and try again."
			End If
			
			If Len(sgMSG) > 0 Then
				MsgBox(sgMSG, MsgBoxStyle.Information, Me.Text)
			End If
		Else
			Beep()
		End If
		
		Exit Sub
ErrorHandler: 
		Call HgOFF(Me)
		Call gnErrWhere("cmdToggleExtraStatus_Click()")
		Exit Sub
		Resume 
	End Sub
	
	''' <summary>
	''' Validates the interval, asks the user to confirm the erase, then prepares the device, erases
	''' its memory and sets the interval, stopping at the first failed step.
	''' </summary>
	Private Sub cmdSetLoggingInterval_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSetLoggingInterval.Click
		
		Dim bResult As Boolean
		Dim sgSend As String
		Dim sgResult As String
		
		Dim lRefetchAttempts As Short
		
		Dim sgMSG As String
		Dim sgCurrentInterval As String
		Dim sgNewInterval As String
		Dim sgDebugInfo As String
		
		On Error GoTo ErrorHandler
		
		bResult = True
		sgResult = ""
		sgSend = ""
		sgMSG = ""
		sgCurrentInterval = ""
		sgNewInterval = "0"
		lRefetchAttempts = 0
		
		sgDebugInfo = ""
		
		If fbBusy = False Then
			If Len(cboCommPort.Text) > 0 Then
				fbBusy = True
				
				sgNewInterval = Trim(txtInterval.Text)
				
				' sgDebugInfo records how far the handler got, and the error reporter receives it
				' as context.
				sgDebugInfo = "1"
				If IsNumeric(sgNewInterval) And Val(sgNewInterval) > 0 And Val(sgNewInterval) < 100 Then
					
					If MsgBox("WARNING! We need to erase any logged data before changing the Logging Interval." & vbCrLf & vbCrLf & "Are you sure you want to erase the device's memory?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, Me.Text) = MsgBoxResult.Yes Then
						
						Call HgON(Me)
						
						sgDebugInfo = "2"
						' InitializeDevice may put its own failure text in sgMSG, which is then
						' shown below.
						bResult = InitializeDevice(SerialPort1, sgMSG)
						If bResult Then
							sgDebugInfo = "3"
							If EraseMemory(SerialPort1) = False Then
								sgDebugInfo = "4"
								bResult = False
								sgMSG = "Problems occurred trying to erase the device's memory"
							End If
						End If
						
						sgDebugInfo = "5"
						If bResult Then
							bResult = SetLoggingInterval(SerialPort1, sgMSG)
						End If
						
						Call HgOFF(Me)
					End If
					
				Else
					sgDebugInfo = "6"
					If Len(Trim(txtInterval.Text)) = 0 Then
						sgMSG = "Please specify a logging interval first"
					Else
						sgMSG = "Please enter a valid logging interval and try again"
					End If
					sgDebugInfo = "7"
					txtInterval.Focus()
				End If
				
				fbBusy = False
			Else
				sgMSG = "Please select a COM Port and try again."
			End If
			
			If Len(sgMSG) > 0 Then
				MsgBox(sgMSG, MsgBoxStyle.Information, Me.Text)
			End If
		Else
			sgDebugInfo = "8"
			Beep()
		End If
		sgDebugInfo = "9"
		
		Exit Sub
ErrorHandler: 
		Call HgOFF(Me)
		Call gnErrWhere("cmdSetLoggingInterval_Click()", , sgDebugInfo)
		Exit Sub
		Resume 
	End Sub
	
	''' <summary>
	''' Erases the device memory after confirmation. The success box appears only when no other
	''' message is pending, so the user never sees both.
	''' </summary>
	Private Sub cmdEraseMemory_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEraseMemory.Click
		
		Dim bResult As Boolean
		Dim sgResult As String
		Dim sgMSG As String
		
		On Error GoTo ErrorHandler
		
		bResult = True
		sgResult = ""
		sgMSG = ""
		
		If fbBusy = False Then
			If Len(cboCommPort.Text) > 0 Then
				' fbBusy is set before the confirmation box, so clicks made while the box is open
				' are rejected.
				fbBusy = True
				
				If MsgBox("WARNING! You are about to erase all data currently stored on the device." & vbCrLf & vbCrLf & "Are you sure you want to continue?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, Me.Text) = MsgBoxResult.Yes Then
					Call HgON(Me)
					bResult = InitializeDevice(SerialPort1, sgMSG)
					If bResult Then
						bResult = EraseMemory(SerialPort1)
						If bResult = False Then
							sgMSG = "Problems occurred trying to erase the device's memory"
						End If
					End If
					Call HgOFF(Me)
					If bResult And Len(sgMSG) = 0 Then
						MsgBox("The device's memory has been erased", MsgBoxStyle.Information, Me.Text)
					End If
				End If
				
				fbBusy = False
			Else
				sgMSG = "Please select a COM Port and try again."
			End If
			
			If Len(sgMSG) > 0 Then
				MsgBox(sgMSG, MsgBoxStyle.Information, Me.Text)
			End If
		Else
			Beep()
		End If
		
		Exit Sub
ErrorHandler: 
		Call HgOFF(Me)
		Call gnErrWhere("cmdEraseMemory_Click()")
		Exit Sub
		Resume 
	End Sub
End Class
