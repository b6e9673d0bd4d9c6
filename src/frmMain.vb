' Declares the state of the main form for a serial-port device link and an Excel report. It holds
' ASCII control bytes and receive buffers for the link, flags for end of transmission and end of
' file, and Excel interop objects with the row counters that track where output goes. Column-index
' constants set the layout of each data row and each summary row. The designer region lists the
' form's controls, including the serial port and the vehicle layout grid. Option Strict Off allows
' the Object-typed fields to be used through late binding and allows implicit narrowing
' conversions.
Option Strict Off
Option Explicit On
Imports CyveVik.XModem1.XModem
Imports System.Threading
Imports Microsoft.Office.Interop     'Using Excel.Application, Workbook, Worksheet etc instead of Excel.Application ... (Is preferable to using native CreateObject command)
Imports WF = Microsoft.VisualBasic.Interaction
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports Microsoft.Win32

<Serializable()> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class frmMain
	Inherits System.Windows.Forms.Form
	
	Dim fSB() As Byte
	
	Const ALLOW_PULSE As Boolean = True
	
	'------------------------- Screen Flag Variables----------------------
	
	'------------------------- End Screen Flag Variables----------------------
	
	Private fsgImportFile As String
	
	''' <summary>
	''' Arrays declared without bounds stay Nothing until a ReDim gives them a size. The Object
	''' buffer is late-bound, so its element type is settled only at run time.
	''' </summary>
	Dim fvPacketBuffer As Object
	Dim farrBuff() As Byte
	Dim fBuffSize As Integer
	
	''' <summary>
	''' Both flags start as False, the Boolean default.
	''' </summary>
	Private fbEOT As Boolean
	Private fbEOF As Boolean
	
	Private fsgInterval As String
	Private fsgExtraStatus As String
    Private fsgDeviceMenu As String

	Const BUFF_SIZE As Short = 1028 'This is the programmed buffer size for the AP3 to call home with
	Const MAX_DATA_ROWS As Integer = 30000

	'Our comm mode
	Private fiTimeout As Short
	Private flStartTicks As Integer
	Private flCurrentTicks As Integer
	
	''' <summary>
	''' A Short field defaults to 0, which equals COMM_NONE, so the form starts in that mode until
	''' something sets COMM_READY.
	''' </summary>
	Private fiCommMode As Short
	Private Const COMM_NONE As Short = 0
	Private Const COMM_READY As Short = 1
	
	'Our comm constants
	Private Const SOH As Short = 1
	''' <summary>
	''' These values are the standard ASCII control codes: STX 2, ETX 3, EOT 4, ENQ 5, ACK 6, CR 13,
	''' NAK 21, CAN 24, ESC 27, RS 30 and US 31.
	''' </summary>
	Private Const STX As Short = 2
	Private Const ETX As Short = 3
	Private Const EOT As Short = 4
	Private Const ENQ As Short = 5
	Private Const ACK As Short = 6
	Private Const CR As Short = 13
	Private Const CAN As Short = 24
	Private Const NAK As Short = 21
	Private Const ESC As Short = 27
    Private Const RecordSeparator As Short = 30
    Private Const UnitSeparator As Short = 31

    '----- CRC bytes for calculate CRC16

    'Our zentenor constants
    Const TIREWORDS As Short = 5
	Const MAX_TIRES_AP3 As Short = 34
	'Maintains a list of which tires are visible and which are invisible

	Dim farrPositionIDs() As Short
	
	''' <summary>
	''' Long in VB.NET is the 64-bit Int64, so this pointer does not share the 32-bit limit of the
	''' Integer tick fields.
	''' </summary>
	Dim flFilePointer As Long
	
	'------------------------Constants----------------------------
	'ALARMS - moved from modDownload (should be moved to setting class down the line)
    Private Const ALARM_LOW_1 As Single = 0.875
    ''' <summary>
    ''' Both thresholds are fractions rather than pressures in any unit: 0.875 is seven eighths and
    ''' 0.75 is three quarters.
    ''' </summary>
    Private Const ALARM_LOW_2 As Single = 0.75
	
	Private Const ALARM_LP As String = "Low Pressure"
	Private Const ALARM_VLP As String = "Very Low Pressure"
	Private Const ALARM_HP As String = "High Pressure"
	Private Const ALARM_HIGHTEMP As Integer = 100
	
	''' <summary>
	''' Each element is an Object, so its conversion to String or to a number happens late-bound at
	''' the point of use.
	''' </summary>
	Private farrAllData() As Object 'In Level-1 Platform class, should be strings which can be separately *split* or converted to other types
	
	'----------------------End Variables---------------------------
	
	Private Const DATA_ROW_START As Short = 10
	''' <summary>
	''' Excel rows and columns are 1-based, so column 1 is column A, and data rows begin at sheet
	''' row 10.
	''' </summary>
	Private Const DATA_COL_START As Short = 1
	
	Private Const PARAM_ROW_START As Integer = 4
	
	Private Const TITLE_COLS As Short = 12
	Private Const IX_TIME As Short = 0
	Private Const IX_PRESSURE As Short = 1
	Private Const IX_TEMP As Short = 2
	Private Const IX_FAULT As Short = 3
	Private Const IX_REFPRESS As Short = 4
	Private Const IX_SIGNAL As Short = 5
	''' <summary>
	''' NUM_COLS counts indexes 0 to 5. IX_VARIANCEPCT and IX_INTERVAL start at 6, past that count,
	''' so they sit outside a row sized by NUM_COLS.
	''' </summary>
	Private Const NUM_COLS As Short = 6
	Private Const IX_VARIANCEPCT As Short = 6
	Private Const IX_INTERVAL As Short = 7
	''' <summary>
	''' StreamWriter buffers its output, so text reaches the file only on Flush or Close.
	''' </summary>
	Private fCSVFile As System.IO.StreamWriter

    'Our LOG File
    Private fsgXLVersion As String
    Private fLogFile As System.IO.StreamWriter

	''' <summary>
	''' Ten summary slots, indexed 0 to 9, one per column of a summary row.
	''' </summary>
	Private Const IX_SUMMARY_POS As Short = 0
	Private Const IX_SUMMARY_PRESSURE As Short = 1
	Private Const IX_SUMMARY_REFPRESSURE As Short = 2
	Private Const IX_SUMMARY_NUMREADINGS As Short = 3
	Private Const IX_SUMMARY_NUMMISSEDREADINGS As Short = 4
	Private Const IX_SUMMARY_NUMWARNINGS As Short = 5
	Private Const IX_SUMMARY_NUMHIGHTEMP As Short = 6
	Private Const IX_SUMMARY_RFSTRENGTH As Short = 7
	Private Const IX_SUMMARY_MESSAGES As Short = 8
	Private Const IX_SUMMARY_RFCOUNT As Short = 9

	Dim arrFault As Object
	
	''' <summary>
	''' These are COM references into a running Excel instance, and Excel generally stays alive
	''' while such references are held.
	''' </summary>
	Dim fxlApp As Excel.Application
	Dim fxlBook As Excel.Workbook
	Dim fxlSheet_Data As Excel.Worksheet
	Dim fxlSheet_Summary As Excel.Worksheet
	Dim fxlChart As Excel.Chart
	Dim fxlSeries As Excel.Series
	
	''' <summary>
	''' Row numbers are 64-bit Long values, well beyond Excel's row limit, so they never overflow
	''' while addressing a sheet.
	''' </summary>
	Dim flCurrRow As Long
	Dim flAlarmsHeaderRow As Long
	Dim flStartRow As Long
	Dim flLastRow As Long
	Dim flTmpRow As Long
    Dim farrImageRow() As Long
	Dim farrStartRow As Object
	
	''' <summary>
	''' The flag defaults to False, and the dates default to Date.MinValue until they are assigned.
	''' </summary>
	Dim fbFormatExcelDates As Boolean
	
    Dim fdStartDate As Date
    Dim fdEndDate As Date

    Const TIMER_INTERVAL As Integer = 120000 ' 2 minutes

#Region " Windows Form Designer generated code "
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' A WithEvents field rebinds its Handles-clause handlers each time a new control is assigned
    ''' to it.
    ''' </summary>
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
	Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents picBannerAd As System.Windows.Forms.PictureBox
    Friend WithEvents picDownloadTab As System.Windows.Forms.PictureBox
    Friend WithEvents picSettingsTab As System.Windows.Forms.PictureBox
    Friend WithEvents picZenteNor As System.Windows.Forms.PictureBox
    Friend WithEvents picVMC As System.Windows.Forms.PictureBox
    Friend WithEvents picVisitUs As System.Windows.Forms.PictureBox
    Friend WithEvents picContactUs As System.Windows.Forms.PictureBox
    Friend WithEvents picDownload As System.Windows.Forms.PictureBox
    Friend WithEvents cmdSetDate As System.Windows.Forms.Button
    Friend WithEvents cmdSetLoggingInterval As System.Windows.Forms.Button
    Friend WithEvents txtInterval As System.Windows.Forms.TextBox
    Friend WithEvents lblCurrentLoggingInterval As System.Windows.Forms.Label
    Friend WithEvents cmdToggleExtraStatus As System.Windows.Forms.Button
    Friend WithEvents cmdEraseMemory As System.Windows.Forms.Button
    Friend WithEvents cboCommPort As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cmdTest As System.Windows.Forms.Button
    Friend WithEvents lblCurrentExtraStatus As System.Windows.Forms.Label
    Friend WithEvents lblCurrentDate As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
	Friend WithEvents chkPromptToErase As System.Windows.Forms.CheckBox
    Friend WithEvents chkSyncDateAfterDownloadOrErase As System.Windows.Forms.CheckBox
    Friend WithEvents pnlSettings As System.Windows.Forms.Panel
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents lblEscape As System.Windows.Forms.Label
    Friend WithEvents lblDL_PULSEandIndustrial As System.Windows.Forms.Label
    Friend WithEvents picConnectWarning As System.Windows.Forms.PictureBox
    Friend WithEvents pnlWelcome As System.Windows.Forms.Panel
    Friend WithEvents cmdAutoFind As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents cmdUpload As System.Windows.Forms.Button
	Friend WithEvents Label2 As System.Windows.Forms.Label
	Friend WithEvents Label3 As System.Windows.Forms.Label
	Friend WithEvents cboPressureUnit As System.Windows.Forms.ComboBox
	Friend WithEvents Label5 As System.Windows.Forms.Label
	Friend WithEvents cboAlarmHigh1 As System.Windows.Forms.ComboBox
	Friend WithEvents Label6 As System.Windows.Forms.Label
	Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtCommDelay As System.Windows.Forms.TextBox
	Friend WithEvents mnuPicDownload As System.Windows.Forms.ContextMenuStrip
	Friend WithEvents mnuBrowseAP3File As System.Windows.Forms.ToolStripMenuItem
	''' <summary>
	''' SerialPort raises DataReceived on a thread-pool thread, not on the UI thread, so controls
	''' must not be touched directly from that handler.
	''' </summary>
	Friend WithEvents SerialPort1 As System.IO.Ports.SerialPort
	Friend WithEvents Label10 As System.Windows.Forms.Label
	Friend WithEvents cboTempUnit As System.Windows.Forms.ComboBox
    Friend WithEvents picImport As System.Windows.Forms.PictureBox
    Friend WithEvents pnlXML_Layouts As System.Windows.Forms.Panel
    Friend WithEvents cboLayout5 As System.Windows.Forms.ComboBox
    Friend WithEvents lblVehicleID5 As System.Windows.Forms.Label
    Friend WithEvents lblVehPos5 As System.Windows.Forms.Label
    Friend WithEvents cboLayout4 As System.Windows.Forms.ComboBox
    Friend WithEvents lblVehicleID4 As System.Windows.Forms.Label
    Friend WithEvents lblVehPos4 As System.Windows.Forms.Label
    Friend WithEvents cboLayout3 As System.Windows.Forms.ComboBox
    Friend WithEvents lblVehicleID3 As System.Windows.Forms.Label
    Friend WithEvents lblVehPos3 As System.Windows.Forms.Label
    Friend WithEvents cboLayout2 As System.Windows.Forms.ComboBox
    Friend WithEvents lblVehicleID2 As System.Windows.Forms.Label
    Friend WithEvents lblVehPos2 As System.Windows.Forms.Label
    Friend WithEvents cboLayout1 As System.Windows.Forms.ComboBox
    Friend WithEvents lblVehicleID1 As System.Windows.Forms.Label
    Friend WithEvents lblVehPos1 As System.Windows.Forms.Label
    Friend WithEvents btnXML_CancelImport As System.Windows.Forms.Button
    Friend WithEvents btnXML_ApplyLayout As System.Windows.Forms.Button
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents cmdCallHomeTest As System.Windows.Forms.Button
    Friend WithEvents lblDL_Industrial As System.Windows.Forms.Label
    ''' <summary>
    ''' Only Layouts is a combo-box column. The other five columns of the grid hold plain text
    ''' cells.
    ''' </summary>
    Friend WithEvents grdVehLayouts As System.Windows.Forms.DataGridView
    Friend WithEvents Pos As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents VehicleID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Layouts As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents VehPos As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents UnitSN As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents UnitID As System.Windows.Forms.DataGridViewTextBoxColumn
#End Region
End Class
