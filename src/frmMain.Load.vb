' Sets up and tears down the main window and creates a hidden Excel instance for other code to
' use. On load, the form fills the serial port list and loads the saved settings, which decide
' whether it opens in Download or Settings mode. It then reads an optional web domain from the
' registry, fetches a banner image, checks for a new version and, if enabled, opens a log file.
' Settings are saved when the form is closing, and an open serial port is closed after it has
' closed.
Imports System.Globalization
Imports System.IO

Partial Class frmMain
	Inherits System.Windows.Forms.Form

	'Declarations
	Dim WithEvents x_modem As XModem1.XModem

	Private Sub frmMain_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
		' fbLoading is cleared on the first activation, so focus is set only once and never while
		' the app is terminating.
		If fbLoading AndAlso Not fbTerminatingApp Then
			picDownload.Focus()
		End If
		fbLoading = False
	End Sub

	Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
		Call SaveSettings()
	End Sub


	Private Sub frmMain_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		' Any runtime error jumps to frmMain_Load_error, skipping the remaining steps; sgWhere tells
		' gnErrWhere which step was reached.
		On Error GoTo frmMain_Load_error

		Dim bData As Boolean
		Dim sgWhere As String = "0"

		Call HgON(Me)
		My.Application.MinimumSplashScreenDisplayTime = 1000

		lblDL_PULSEandIndustrial.Visible = True
		lblDL_Industrial.Visible = False
		picImport.Visible = True
		lblDL_Industrial.Top = lblDL_PULSEandIndustrial.Top

		sgWhere = "1"
		gsgVersion = My.Application.Info.Title & " v" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & "." & My.Application.Info.Version.Revision
		Me.Text = gsgVersion

		lblCurrentDate.Text = ""
		lblCurrentExtraStatus.Text = ""
		lblCurrentLoggingInterval.Text = "0-99 minutes"

		sgWhere = "2"
		Dim sPort As String
		For Each sPort In My.Computer.Ports.SerialPortNames
			cboCommPort.Items.Add(sPort)
		Next

		sgWhere = "3"
		'---- LOAD SYSTEM PARAMETERS ----
		bData = LoadSettings()

		sgWhere = "4"

		sgWhere = "5"
		fiCommMode = COMM_NONE
		fbEOT = False
		lblStatus.Text = ""
		lblStatus.Visible = False

		sgWhere = "6"
		' The three panels share one location, and the welcome panel is raised last so it ends up
		' on top.
		pnlSettings.Location = pnlWelcome.Location
		pnlSettings.BringToFront()
		pnlXML_Layouts.Location = pnlWelcome.Location
		pnlXML_Layouts.BringToFront()

		pnlWelcome.BringToFront()

		If bData Then
			SetMode("Download")
		Else
			SetMode("Settings")
		End If

		sgWhere = "7"
		sgWhere = "8"
		' The key is opened read-only and is Nothing when absent, in which case the domain keeps
		' its existing value.
		Dim regkey As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Tyre Database Systems\Settings", False)
		sgWhere = "9"
		If Not regkey Is Nothing Then
			sgWhere = "9a"
			Dim oValue As Object = regkey.GetValue("ALTERNATE WWW DOMAIN", "www.support-site.example")

			If Not oValue Is Nothing Then
				gsgQUALALIA_WWWDOMAIN = oValue.ToString
			End If

		End If


		sgWhere = "9b"
		If Not regkey Is Nothing Then
			regkey.Close()
		End If
		Call LoadWebImageToPictureBox(picBannerAd, "http://" & gsgQUALALIA_WWWDOMAIN & "/VMC_support/PressureAgentImages/default.png")

		sgWhere = "10"

		Call CheckForNewVersion()

		sgWhere = "11"

		' The file name is stamped to the second, and the writer is opened without appending, so
		' it overwrites any file with the same name.
		If fbEnableLogging And My.Computer.FileSystem.DirectoryExists("c:\temp\") Then
			MsgBox("Logging Enabled", vbOKOnly + vbInformation, Me.Text)
			fLogFile = My.Computer.FileSystem.OpenTextFileWriter("c:\temp\PressureAgent_" & Now.ToString("yyyyMMddHHmmss") & ".log", False, fEncoding)
		End If

		fcolParams.OverwriteExisting = False

NormalExit:
		Call HgOFF(Me)
		Exit Sub

frmMain_Load_error:
		Call HgOFF(Me)
		gnErrWhere("frmMain_Load()", Nothing, sgWhere)
		Exit Sub
		Resume

	End Sub

	Private Sub frmMain_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

		' Errors are ignored so that closing the port can never interrupt shutdown.
		On Error Resume Next
		If SerialPort1.IsOpen Then
			SerialPort1.Close()
		End If

		Exit Sub

	End Sub

	Public Function Excel_Init(ByRef io_xlApp As Excel.Application, ByRef io_xlBook As Excel.Workbook) As Boolean

		On Error GoTo Excel_Init_error

		io_xlApp = New Excel.Application
		CultureInfoON(io_xlApp)
		' The comparison with 12 converts the version text using the current culture, so "16.0"
		' becomes "16,0" in comma cultures and then reads as 16.
		If NumberFormatInfo.CurrentInfo.NumberDecimalSeparator = "," Then
			fsgXLVersion = Replace(io_xlApp.Version, ".", ",")
		Else
			fsgXLVersion = io_xlApp.Version
		End If
		fbFormatExcelDates = fsgXLVersion > 12
		If fsgXLVersion > 12 Then
			fsgExcelDateFormat = ExcelDateTimeFormat(io_xlApp)
		End If

		' If the workbook is not created, or any step raises an error, the function returns the
		' default False.
		If xlNewWorkbook(io_xlApp, io_xlBook, 1, Nothing, False) Then

			io_xlApp.Visible = False
			io_xlApp.ScreenUpdating = False
			Excel_Init = True
		Else
			Excel_Init = False
		End If

ExitHere:
		Exit Function

Excel_Init_error:
		Call gnErrWhere("Excel_Init()", Nothing, "")
		Exit Function
		Resume
	End Function

End Class
