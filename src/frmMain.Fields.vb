Imports System.ComponentModel
Imports System.IO
Imports System.IO.Ports
Imports System.Text

Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer

    Dim fbEnableLogging As Boolean = False
    Private flLine As Long = 1
    ''' <summary>
    ''' Code page 28591 is ISO-8859-1, which maps each byte 0-255 to exactly one character, so byte
    ''' values survive conversion to and from text.
    ''' </summary>
    Private fEncoding As Encoding = Encoding.GetEncoding(28591)
    Private fbLoading As Boolean = True
    Private fbBusy As Boolean = False
    Private fbCancelDownload As Boolean = False
    Private fbTerminatingApp As Boolean = False 'Flag to avoid double termination handling.
    Private fbImportFromExistingAP3File As Boolean = False
    Private fbPulseImport As Boolean = False
    Private fsgPressureUnit As String = "PSI"
    Private fsgTempUnit As String = "C"
    Private fbRepeatExtraStatusIgnored As Boolean = False 'Per download. Indicate if the Extra status message has been displayed already.

    Private flProgressSetPoint As Long = 0

    Private usCRC(0 To 255) As Integer
    Private fiMaxTyres As Short = MAX_TIRES_AP3
    Private farrAllTyres(0 To 40) As Boolean
    Private fiPosCount As Short = 0
    Private ALARM_HIGH_1 As Single = 1.24
    Private fbMelteFenVersion As Boolean = False  'Are we dealing with the MelteFen version of the downloader?
    Private sgMelteFenCombo As String = ""
    Private farrData(0,0) As Object
    Private farrHeaders(0, 0) As Object
    Private farrSummary(0, 0) As Object
    ''' <summary>
    ''' Field initializers run in textual order, so fiMaxTyres must be declared above this line;
    ''' with 34 it gives 35 slots, 0 to 34.
    ''' </summary>
    Private farrSensorIDs(0 To fiMaxTyres) As String

    Private fcolAlerts As MyCollection = New MyCollection
    Private fiNumAlerts As Integer = 0
    Private fcolParams As MyCollection = New MyCollection
    'Excel file related.
    Private fiFaultCol As Short = 0
    Private fiPressCol As Short = 0
    Private fiRefPressCol As Short = 0
    Private fsgExcelDateFormat As String = ""
    Private fsgMonitorID As String = ""
    Private fsgVehID As String = ""


    'XML file.
    Dim flstLayouts As List(Of XMLLayouts) = New List(Of XMLLayouts)

    Private fbBtnApplyXMLLayoutClicked As Boolean = False
    Private flstPositions As List(Of XMLPositions) = New List(Of XMLPositions)

    Private timerDelegate As System.Threading.TimerCallback = New System.Threading.TimerCallback(AddressOf CallHomeTimer)
    Private autoEvent As New System.Threading.AutoResetEvent(True)
    ''' <summary>
    ''' First due after 2 minutes, once frmMain_Load has read the support site's domain. It then
    ''' repeats every 2 minutes on a thread-pool thread, so the callback must not assume the form's
    ''' controls exist.
    ''' </summary>
    Private CallHomeSchedule As New System.Threading.Timer(timerDelegate, autoEvent, TIMER_INTERVAL, TIMER_INTERVAL)

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        InitializeComponent()
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        ' Managed components are released only on an explicit Dispose, not from the finalizer.
        If Disposing Then
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub
End Class
