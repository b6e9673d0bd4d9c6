Imports CyveVik.Common

Imports System.IO
Imports System.IO.Ports
Imports System.Threading

Imports System.Xml
Imports System.Globalization

Partial Friend Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Variables"

#End Region


#Region "Download and Import"

    'When the Import button is clicked ...
    ' ... picImport_Click displays a file picker so the user can browse
    Private Sub picImport_Click(sender As Object, e As EventArgs) Handles picImport.Click

        ' The error handler restores the buttons, the progress bar and the busy flags, so the form
        ' is not left locked after a failure.
        On Error GoTo ErrorHandler

        Dim sgError As String
        Dim dialog As OpenFileDialog
        Dim bResult As Boolean
        ' The apply pass clears fbBtnApplyXMLLayoutClicked below, so the pass is kept here for the log.
        Dim bApplyPass As Boolean = fbBtnApplyXMLLayoutClicked

        Dim elemList As XmlNodeList = Nothing

        If Not fbBusy Then

            sgError = ""
            dialog = New OpenFileDialog
            bResult = True

            ' Import runs in two passes. The first pass shows the picker, validates the file and
            ' collects its layouts. The second pass starts when the apply-layout flag is set,
            ' skips the picker and imports the fsgImportFile kept from the first pass.
            If fbBtnApplyXMLLayoutClicked = False Then

                ' Resetting these first means that cancelling the picker leaves fsgImportFile
                ' empty, so the import below is skipped.
                fbPulseImport = False
                fbImportFromExistingAP3File = False
                fsgImportFile = ""

                dialog.Title = "Open Data File"
                dialog.Filter = "XML files|*.xml|AP3 files|*.ap3"
                dialog.FilterIndex = 1
                dialog.Multiselect = False

                ' The filter defaults to the file type used last, which is saved when an import
                ' starts.
                If My.Settings.ImportType = "XML" Then
                    dialog.FilterIndex = 1
                ElseIf My.Settings.ImportType = "AP3" Then
                    dialog.FilterIndex = 2
                End If

                'Open the file picker dialog
                If dialog.ShowDialog() = DialogResult.OK AndAlso Not dialog.FileName Is Nothing Then
                    If My.Computer.FileSystem.FileExists(dialog.FileName) Then
                        fsgImportFile = dialog.FileName
                    Else
                        sgError = "File '" & dialog.FileName & "' not found. Please try again."
                    End If
                End If

            End If

            'Only execute the rest of the code if a file was selected from the file picker dialog
            If fsgImportFile.Length > 0 Then

                HgON(Me)

                'Ensure all alert messages are gone (in case they selected the menu to view all alerts)
                fcolAlerts = New MyCollection
                fcolAlerts.OverwriteExisting = False

                'Indicate a busy state
                picImport.Image = My.Resources.FileImport_green

                lblStatus.Text = ""
                lblStatus.Visible = True
                lblEscape.Visible = True

                'Hide Settings panel and show the DataGridView panel
                SetMode("Download")

                'Visual feedback for progress
                ProgressBar1.Maximum = 3
                ProgressBar1.Value = 0
                ProgressBar1.Visible = True
                lblEscape.Visible = True
                picConnectWarning.Visible = False

                ' The extension decides the path: names ending in .xml, in any case, go through
                ' the XML import, and every other file goes through the AP3 path.
                If fsgImportFile.EndsWith(".xml", StringComparison.InvariantCultureIgnoreCase) Then

                    My.Settings.ImportType = "XML"
                    My.Settings.Save()

                    fbPulseImport = True
                    fbBusy = True

                    If fbBtnApplyXMLLayoutClicked = False Then

                        'Validate the file and its data
                        WriteToLog("Calling ImportXML_Validate()")
                        bResult = ImportXML_Validate(fsgImportFile, sgError)
                    Else
                        'Perform the import
                        WriteToLog("Calling ImportXmlFile()")
                        bResult = ImportXmlFile(fsgImportFile, sgError)

                    End If


                    ' Busy is cleared before the message box so that the hover handlers can
                    ' restore the button image.
                    fbBusy = False

                    If (bResult) Then
                        If sgError.Length = 0 Then
                            If fbBtnApplyXMLLayoutClicked = True Then
                                sgError = "Import Complete."
                            End If
                        End If
                    End If

                    ' After validation, the form switches to the layout screen and waits for the
                    ' user to apply layouts, which runs this handler again.
                    If fbBtnApplyXMLLayoutClicked = False AndAlso bResult Then
                        SetMode("XMLVehicleLayoutNEW")
                    Else
                        'Hide progress bar and enable download button as we are done
                        picImport.Image = My.Resources.FileImport_blue

                        ProgressBar1.Visible = False
                        lblEscape.Visible = False
                        picConnectWarning.Visible = True

                        lblStatus.Text = ""
                        lblStatus.Visible = False

                        'Reset all variables associated with Applying Layouts
                        fbBtnApplyXMLLayoutClicked = False
                        ' Clearing both lists and the flag means the next Import click starts
                        ' again with the picker and a fresh validation pass.
                        flstLayouts.Clear()
                        flstPositions.Clear()

                        Refresh()

                    End If

                    'Display the return message (if any)
                    If Len(sgError) Then
                        BringToFront()
                        MsgBox(sgError, MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, Text)
                    End If

                Else
                    'The selected file is an AP3!

                    My.Settings.ImportType = "AP3"
                    My.Settings.Save()

                    'So, we open AP3 file and create the Excel spreadsheet...
                    DoDownload(fsgImportFile)

                End If

            End If

            HgOFF(Me)

        End If

        ' The log file is closed only after the apply pass. The validation pass leaves it open so
        ' the import pass can keep writing to it.
        If bApplyPass = True And fbEnableLogging = True And fLogFile IsNot Nothing Then
            fLogFile.Close()
        End If

        Exit Sub

ErrorHandler:

        HgOFF(Me)

        'Hide progress bar and enable download button as we are done
        ProgressBar1.Visible = False
        lblEscape.Visible = False
        picConnectWarning.Visible = True

        fbBusy = False
        fbCancelDownload = False

        lblStatus.Text = ""
        lblStatus.Visible = False

        picImport.Image = My.Resources.FileImport_blue

        fbBtnApplyXMLLayoutClicked = False

        gnErrWhere("picImport_Click()")

        If fbEnableLogging = True And fLogFile IsNot Nothing Then
            fLogFile.Close()
        End If

        Exit Sub
        Resume

    End Sub

    'Animate the Import button as the mouse enters and leaves it
    Private Sub picImport_MouseEnter(sender As Object, e As EventArgs) Handles picImport.MouseEnter
        ' The hover image changes only while idle, so the green busy image stays in place during
        ' an import.
        If Not fbBusy Then
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Hand
            picImport.Image = My.Resources.FileImport_green
        End If
    End Sub
    Private Sub picImport_MouseLeave(sender As Object, e As EventArgs) Handles picImport.MouseLeave
        If Not fbBusy Then
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            picImport.Image = My.Resources.FileImport_blue
        End If
    End Sub
    Private Sub picImport_MouseMove(sender As Object, e As MouseEventArgs) Handles picImport.MouseMove
        If Not fbBusy Then
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Hand
        End If
    End Sub

    'Handles the Download when the Download button is clicked
    Private Sub cmdDownload_Click(sender As Object, e As EventArgs) Handles picDownload.Click

        DoDownload()

    End Sub

    'Download/Import data
    ' Called by: cmdDownload_Click(), picImport_Click()
    Public Sub DoDownload(Optional i_sgAP3File As String = Nothing)

        On Error GoTo ErrorHandler
        Dim bResult As Boolean
        Dim sgError As String
        ' The checkbox is read once at the start, so changing it during a download has no effect
        ' on this run.
        Dim bSyncDate As Boolean = chkSyncDateAfterDownloadOrErase.Checked
        Dim bErased As Boolean
        Dim bStop As Boolean = False
        Dim sgProgress As String = "0"

        fbImportFromExistingAP3File = False
        bResult = True
        sgError = ""

        If Not fbBusy Then

            'Ensure all alert messages are gone (in case they selected the menu to view all alerts)
            fcolAlerts = New MyCollection
            fcolAlerts.OverwriteExisting = False

            If Not i_sgAP3File Is Nothing Then

                'The AP3 file path was specified, which implies that we are importing from an AP3 file
                If My.Computer.FileSystem.FileExists(i_sgAP3File) Then
                    'It exists. Save the file path, the program will know what to do from here on.
                    fbImportFromExistingAP3File = True
                    fsgImportFile = i_sgAP3File
                Else
                    bResult = False
                    sgError = "The AP3 file '" & i_sgAP3File & "' does not exist, or is not accessible."
                End If

            Else
                fsgImportFile = Nothing

            End If

            If bResult Then

                ' Holding Ctrl while clicking Download sets bStop. After the download, the raw
                ' data path is then shown and the user can cancel before the Excel step. Imports
                ' from an AP3 file never set this.
                If (Control.ModifierKeys And Keys.Control) = Keys.Control And fsgImportFile Is Nothing Then bStop = True

                ' sgProgress only records how far the routine got, and the error handler passes it
                ' to gnErrWhere.
                sgProgress = "1"

                HgON(Me)

                fbBusy = True

                picDownload.Image = My.Resources.Download_green

                sgProgress = "2"

                'Ensure that the user has a valid number entered for Communication Delay
                If Not IsNumeric(txtCommDelay.Text) Then
                    ' IsNumeric is checked first so that CInt below is never reached with plain
                    ' text. The accepted range is 0 to 10000.
                    bResult = False
                    sgError = "Invalid value specified for the Communication Delay setting. Please enter a number between 0 and 10000."
                    SetMode("Settings")
                Else
                    If CInt(txtCommDelay.Text) < 0 Or CInt(txtCommDelay.Text) > 10000 Then
                        bResult = False
                        sgError = "Invalid value specified for the Communication Delay setting. Please enter a number between 0 and 10000."
                        SetMode("Settings")
                    End If
                End If

            End If

            If bResult = True And fbCancelDownload = False Then

                sgProgress = "3"

                'Save settings
                SaveSettings()

                sgProgress = "4"

                lblStatus.Text = ""
                lblStatus.Visible = True

                'If we are not importing from an AP3 file, then connect to the Monitor
                If fsgImportFile Is Nothing Then
                    'Connect to the Monitor 
                    lblStatus.Text = "Connecting to device ..."
                    bResult = InitializeDevice(SerialPort1, sgError)
                    If bResult = True Then
                        sgProgress = "5"

                        'Hide Settings panel and show the DataGridView panel
                        SetMode("Download")

                        sgProgress = "5b"
                    Else
                        sgProgress = "6"
                        bResult = False
                        SetMode("Settings")
                        sgProgress = "6b"
                    End If
                Else
                    'Hide Settings panel and show the DataGridView panel
                    SetMode("Download")
                End If

                ProgressBar1.Value = 1

            End If

            sgProgress = "7"

            'If we don't have a file path, then we will need to connect and download the data using Serial
            sgProgress = "8"

            If bResult = True And fbCancelDownload = False Then
                'Visual feedback for progress
                sgProgress = "9"
                ' The bar has three steps: connect and download, build the workbook, and finish.
                ProgressBar1.Maximum = 3
                ProgressBar1.Value = 0
                ProgressBar1.Visible = True
                lblEscape.Visible = True
                picConnectWarning.Visible = False

                sgProgress = "10"

                If fsgImportFile Is Nothing Then

                    'Download the data from the monitor (and write to the AP3 file)
                    lblStatus.Text = "Downloading data ..."

                    sgProgress = "11"
                    sgProgress = "12"


                    bResult = DownloadToAP3File_SR(sgError)


                    sgProgress = "13"

                End If

                sgProgress = "14"
                If bStop Then
                    If MsgBox("Your raw data was saved to :" & vbNewLine & vbNewLine & fsgImportFile & vbNewLine & vbNewLine & "Click OK to continue or Cancel to stop.", MsgBoxStyle.OkCancel, "Debug Info") = MsgBoxResult.Cancel Then fbCancelDownload = True
                End If

            End If

            sgProgress = "15"

            If bResult = True And fbCancelDownload = False Then

                ProgressBar1.Value = 2

                'Read data from AP3, write to spreadsheet
                If bResult = True And fbCancelDownload = False Then
                    lblStatus.Text = "Creating Excel worksheet ..."
                    sgProgress = "16"
                    bResult = AP3_To_Excel_FS(sgError)
                    sgProgress = "17"

                    ProgressBar1.Value = 3
                    ProgressBar1.Visible = False
                    lblEscape.Visible = False
                    picConnectWarning.Visible = True

                    lblStatus.Text = ""
                    lblStatus.Visible = False

                    sgProgress = "18"

                End If

                sgProgress = "19"

                'Erase the monitor's memory if "Prompt To Erase" is enabled
                sgProgress = "20"

                If bResult = True And fbCancelDownload = False Then
                    sgProgress = "21"
                    ' Erasing is offered only for serial downloads. When the erase question is
                    ' shown, it serves as the completion notice, so no "Download Complete."
                    ' message is added.
                    If chkPromptToErase.Checked = True And Not fbImportFromExistingAP3File Then
                        sgProgress = "22"
                        If fbCancelDownload = False And MsgBox("Download complete." & vbNewLine & vbNewLine & "Do you want to erase the device's memory?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, Text) = MsgBoxResult.Yes Then
                            sgProgress = "23"
                            bErased = EraseMemory(SerialPort1)
                            If bErased Then
                                sgProgress = "24"
                                ' A successful erase turns off the date sync that would otherwise
                                ' follow.
                                bSyncDate = False
                            End If
                        End If

                    Else
                        If Not fbImportFromExistingAP3File Then
                            sgError = "Download Complete."
                        Else
                            sgError = "Import Complete."
                        End If

                    End If

                    If bSyncDate And fbCancelDownload = False And Not fbImportFromExistingAP3File Then
                        ' The monitor's date is set only after a live serial download, never after
                        ' an import.
                        bResult = SetDate(SerialPort1, True)
                    End If

                Else
                    'Error. If no error message, or at least a status message, then set sgError
                    If Len(sgError) = 0 Then
                        sgError = "The download failed."
                    End If

                End If

            End If

            ' A cancel replaces any other message, including a completion message.
            If fbCancelDownload Then
                sgError = "Download was cancelled"
            End If

            sgProgress = "26"

            'Hide progress bar and enable download button as we are done
            fbBusy = False

            picDownload.Image = My.Resources.Download_blue

            ProgressBar1.Visible = False
            lblEscape.Visible = False
            picConnectWarning.Visible = True

            lblStatus.Text = ""
            lblStatus.Visible = False

            Me.Refresh()

            sgProgress = "27"

            HgOFF(Me)

            'Display the return message (if any)
            If Len(sgError) Then
                sgProgress = "28"
                BringToFront()
                MsgBox(sgError, MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, Text)
            End If

        End If

        sgProgress = "29"
        ' This is cleared on every exit path, so an Escape cancel applies only to the run in
        ' progress.
        fbCancelDownload = False

        Exit Sub

ErrorHandler:

        HgOFF(Me)

        'Hide progress bar and enable download button as we are done
        ProgressBar1.Visible = False
        lblEscape.Visible = False
        picConnectWarning.Visible = True

        fbBusy = False
        fbCancelDownload = False

        lblStatus.Text = ""
        lblStatus.Visible = False

        picDownload.Image = My.Resources.Download_blue

        gnErrWhere("DoDownload()", , sgProgress)

        Exit Sub
        Resume

    End Sub

    Public Function ImportXMLFileOLD(i_sgFile As String, ByRef io_sgMSG As String) As Boolean

    End Function

    Public Function ImportXmlFile(i_sgFile As String, ByRef io_sgMSG As String) As Boolean

        Dim elemList As XmlNodeList = Nothing
        Dim dElemTimestamp As DateTime

        Dim iVehPos As Short

        Dim bResult As Boolean = True

        ' Indices run from 0 to 40, which gives 41 slots.
        Dim lLineCount(40) As Integer '40 tyres max

        Dim iNumSnapshots As Integer
        Dim iProcessedVehPos As Short = 0

        Dim sgLayout As String = ""
        Dim sgRawLayout As String = ""
        Dim sgUnitID As String = ""
        Dim sgUnitSN As String = ""
        Dim sgUnitPos As String = ""
        Dim bProcessVehPos As Boolean = False
        Dim sgTempOffset As String

        Dim bSkipUnit As Boolean = False
        Dim bSkipSens As Boolean = False
        Dim bSkipAlert As Boolean = False

        Try
            'Tracks the number of alerts (for debugging purposes)
            fiNumAlerts = 0

            fsgPressureUnit = Trim(cboPressureUnit.Text)
            fsgTempUnit = Trim(cboTempUnit.Text)

            'Convert our defined temp offset
            If fsgTempUnit = "C" Or fsgTempUnit = "Convert C to F" Then
                sgTempOffset = "128"
            Else
                sgTempOffset = "255"
            End If

            Dim doc As New XmlDocument()
            ' With no resolver, DTDs and external entities referenced by the file are not fetched
            ' while it loads.
            doc.XmlResolver = Nothing
            doc.Load(i_sgFile)

            ' Only event elements directly under the root log element are read.
            elemList = doc.SelectNodes("log/event")

            'Iterate through the list of layouts ...
            For Each XMLLayoutsItem As XMLLayouts In flstLayouts

                If bResult = True And fbCancelDownload = False Then
                    'Ignore all tyres which are not yet defined
                    For iTemp = 0 To UBound(lLineCount)
                        lLineCount(iTemp) = 0
                    Next
                End If

                If bResult = True And fbCancelDownload = False Then

                    bResult = ImportXML_ProcessLayout(io_sgMSG, XMLLayoutsItem)

                End If

                If bResult = True And fbCancelDownload = False Then
                    With ProgressBar1
                        ' The bar advances one step per event, so its maximum is the event count
                        ' of the whole file, not of one layout.
                        .Maximum = elemList.Count
                        .Value = 0
                    End With

                    'Track the current Monitor's device ID (DSN)
                    fsgMonitorID = XMLLayoutsItem.UnitSN.Split("-")(0)

                    'Code Reuse - Set up the spreadsheet
                    bResult = Excel_Init(fxlApp, fxlBook)

                    'Initialise arrays
                    If bResult = True And fbCancelDownload = False Then
                        bResult = InitArrays()
                    End If

                    If bResult = True And fbCancelDownload = False Then

                        bSkipUnit = False

                        'Start the import process
                        lblStatus.Text = "Downloading data ..."
                        lblStatus.Update()

                        Dim elem As XmlNode
                        'Loop through the nodes
                        For Each elem In elemList

                            'Iterate through each <event> element
                            ProgressBar1.Value += 1
                            ProgressBar1.Update()

                            ' An event without a type attribute throws here and ends the import
                            ' through the Catch below.
                            Select Case elem.Attributes("type").Value

                                Case "snapshot_start"

                                    'Debugging element, not required
                                    iNumSnapshots += 1

                                Case "unit"
                                    'NOTE: The unit element does NOT have a meta node

                                    'we only process the snapshot if the current unit SN matches the unit's SN in the last unit type event that precedes it time wise
                                    bSkipUnit = False
                                    bResult = ImportXMLFile_CheckNode(elem, bSkipUnit, io_sgMSG, XMLLayoutsItem)

                                    If bSkipUnit = False Then

                                        If bResult = True And fbCancelDownload = False Then

                                            ' A unit event is processed only when both its usn and
                                            ' its raw layout match the layout currently being
                                            ' exported.
                                            If elem.Attributes("usn").Value = XMLLayoutsItem.UnitSN And elem.Attributes("layout").Value = XMLLayoutsItem.RawLayout Then

                                                bResult = ImportXMLFile_ProcessNode(elem, dElemTimestamp, iVehPos, lLineCount, io_sgMSG)

                                            End If


                                        End If
                                    End If

                                Case "sens"

                                    'we're searching for blank data, so we don't want to process any sensor reading which actually HAS data, we want blank only
                                    bSkipSens = False
                                    If bSkipUnit = False Then
                                        If bResult = True And fbCancelDownload = False Then
                                            bResult = ImportXMLFile_CheckNode(elem, bSkipSens, io_sgMSG, XMLLayoutsItem)

                                        End If
                                    End If

                                    'we only process the snapshot if the current unit SN matches the unit's SN in the last unit type event that precedes it time wise
                                    If bSkipUnit = False And bSkipSens = False Then
                                        If bResult = True And fbCancelDownload = False Then

                                            'within sens, we only process nodes which are "blank" (aka no temp or pressure)
                                            If elem.Attributes("pres").Value <> "255" And elem.Attributes("temp").Value <> sgTempOffset And elem.Attributes("age").Value <> "255" Then

                                                bResult = ImportXMLFile_ProcessNode(elem, dElemTimestamp, iVehPos, lLineCount, io_sgMSG)

                                            End If
                                        End If
                                    End If

                                Case "alert"

                                    'alert nodes do not share the same meta nodes we have seen with unit and sens, thus we do a bit of a work around
                                    'which is why the check node also processes the node, so we modify ProcessNode to handle alert nodes
                                    bSkipAlert = False
                                    If bSkipUnit = False Then
                                        If bResult = True And fbCancelDownload = False Then

                                            bResult = ImportXMLFile_CheckNode(elem, bSkipAlert, io_sgMSG, XMLLayoutsItem)

                                            'NOTE: We process alert reading here because the Hex Flags in their meta node determine which bit to flag as having been read...
                                            'Unless the Token ID matched the alert... so in this case we should skip this
                                            If bSkipAlert = False Then
                                                bResult = ImportXMLFile_ProcessNode(elem, dElemTimestamp, iVehPos, lLineCount, io_sgMSG)

                                            End If

                                        End If
                                    End If

                                Case Else

                            End Select
                            ' The first failure stops the event scan, and the checks after it skip
                            ' the Excel steps.
                            If bResult = False Then Exit For

                        Next

                    End If

                    'Process each of the tyres read and create an Excel spreadsheet
                    If bResult = True And fbCancelDownload = False Then

                        lblStatus.Text = "Creating Excel worksheet ..."
                        lblStatus.Update()

                        iProcessedVehPos = 0

                        ' farrAllTyres is read from 1 to fiMaxTyres. iProcessedVehPos numbers only
                        ' the positions that are present, so positions 2 and 5 get sheet numbers 1
                        ' and 2.
                        For iTyre As Integer = 1 To fiMaxTyres

                            If farrAllTyres(iTyre) = True Then

                                iVehPos = CShort(iTyre)

                                iProcessedVehPos = iProcessedVehPos + 1

                                'Note: Only some formatting is performed here
                                'sheet values and sheet list formats are performed in the Excel_SummarySheet
                                bResult = Excel_SetPositionDataAndFormat(iProcessedVehPos, iVehPos, lLineCount, io_sgMSG)

                                If bResult = False OrElse fbCancelDownload = True Then
                                    Exit For
                                End If

                            End If
                        Next

                    End If

                    'NOTE: Currently, 29mar2016, only for NEW file downloads, do we create the XLS summary sheet

                    If bResult = True And fbCancelDownload = False Then

                        ' The summary sheet is written once per layout, after all its position
                        ' sheets exist.
                        bResult = Excel_SummarySheet(False, -1, lLineCount, iProcessedVehPos, XMLLayoutsItem.UnitID, XMLLayoutsItem.UnitSN)

                    End If

                End If

                ' A failure or cancel on one layout stops the remaining layouts as well.
                If bResult = False OrElse fbCancelDownload = True Then Exit For
            Next

            ' Each cleanup call has its own Try, so a failing Excel call does not skip the rest.
            ' The workbook is closed without saving, and Excel is made visible and then told to
            ' quit.
            If bResult = False OrElse fbCancelDownload = True Then
                'Error on this monitor
                Try
                    fxlBook.Close(False)
                Catch

                End Try

                Try
                    fxlApp.Visible = True

                Catch

                End Try

                Try
                    CultureInfoOFF()
                Catch

                End Try

                Try
                    fxlApp.Quit()
                Catch

                End Try

            End If

        Catch ex As Exception

            gnErrWhere("ImportXmlFile()", ex)

            'Error on this monitor
            Try
                fxlBook.Close(False)

            Catch

            End Try

            Try
                fxlApp.Visible = True

            Catch

            End Try

            Try
                CultureInfoOFF()

            Catch

            End Try

            Try
                fxlApp.Quit()
            Catch

            End Try

            Return False

        End Try

        Return bResult

    End Function

    'Validates the existing file, and its Monitor ID (device ID)
    'Also counts how many events there are in the file; if there are no events, then there is no data to process
    'The code then searches for ALL the tyre layouts in the file
    Public Function ImportXML_ValidateOLD(i_sgFile As String, ByRef io_sgMSG As String) As Boolean

        On Error GoTo ErrorHandler

        Dim bResult As Boolean = True

        Dim elemList As XmlNodeList = Nothing

        Dim doc As New XmlDocument()
        doc.XmlResolver = Nothing
        doc.Load(i_sgFile)

        'Check if data file is valid
        elemList = doc.GetElementsByTagName("log")

        ' This requires exactly one log element with a non-empty dsn. It sets fsgMonitorID, which
        ' ImportXML_FindAllLayoutsOLD needs to match usn prefixes.
        If elemList.Count = 1 Then
            If Not elemList.Item(0).Attributes("dsn") Is Nothing Then
                fsgMonitorID = elemList.Item(0).Attributes("dsn").Value
                If fsgMonitorID.Length = 0 Then
                    bResult = False
                    io_sgMSG = "Data file does not contain a valid Monitor ID (DSN). Unable to continue."
                End If
            Else
                bResult = False
                io_sgMSG = "Data file does not contain a valid Monitor ID (DSN). Unable to continue."
            End If
        Else
            bResult = False
            io_sgMSG = "Data file does not appear to be a valid ZenteNor XML file. Unable to continue."
        End If

        If bResult = True And fbCancelDownload = False Then
            'Check that there are nodes to be read...
            elemList = doc.GetElementsByTagName("event")

            If elemList.Count = 0 Then
                bResult = False
                io_sgMSG = "Data file does not contain any readings. Unable to continue."
            End If
        End If


        If bResult = True And fbCancelDownload = False Then
            'Search for the list of ALL tyre layouts to apply
            If fbBtnApplyXMLLayoutClicked = False Then
                ' The event list checked above is passed on, so layouts come from event elements
                ' only.
                bResult = ImportXML_FindAllLayoutsOLD(elemList, io_sgMSG)
            End If
        End If

        Return bResult

ErrorHandler:

        gnErrWhere("ImportXML_Validate()")
        Return False

        Resume

    End Function

    Public Function ImportXML_Validate(i_sgFile As String, ByRef io_sgMSG As String) As Boolean

        'NOTE: This function  replaces the ImportXML_ValidateNew() I created 28AUG2016 15:00:00

        On Error GoTo ErrorHandler

        Dim bResult As Boolean = True

        Dim elemList As XmlNodeList = Nothing

        Dim doc As New XmlDocument()
        doc.XmlResolver = Nothing
        doc.Load(i_sgFile)

        'Check if data file is valid
        If doc.GetElementsByTagName("log").Count = 0 Then
            bResult = False
            io_sgMSG = "Data file does not appear to be a valid ZenteNor XML file. Unable to continue."
        End If

        If bResult = True And fbCancelDownload = False Then
            'Check that there are nodes to be read...
            elemList = doc.GetElementsByTagName("event")

            If elemList.Count = 0 Then
                bResult = False
                io_sgMSG = "Data file does not contain any readings. Unable to continue."
            End If
        End If


        If bResult = True And fbCancelDownload = False Then
            'Search for the list of ALL tyre layouts to apply
            If fbBtnApplyXMLLayoutClicked = False Then
                bResult = ImportXML_FindAllLayouts(elemList, io_sgMSG)
            End If
        End If

        Return bResult

ErrorHandler:

        gnErrWhere("ImportXML_Validate()")
        Return False

        Resume

    End Function

    'Loops through the XML file to find all possible tyre position layouts
    Public Function ImportXML_FindAllLayoutsOLD(ByRef i_elemList As XmlNodeList, ByRef io_sgMSG As String) As Boolean

        Dim bResult As Boolean = True
        Dim iTempSN As Integer = 0
        Dim dTimestamp As DateTime

        ' A fixed en-US culture makes timestamps parse month first, whatever the machine's
        ' regional settings are.
        Dim oCulture As CultureInfo = CultureInfo.GetCultureInfo("en-US")
        Dim XMLLayoutsItem As XMLLayouts

        Try

            ' The layout list is rebuilt from scratch on every call.
            flstLayouts.Clear()

            For Each currentLayout As XmlNode In i_elemList

                'Only check the unit type nodes. Ensure that the tyre is NOT set to "Unknown" (ie tyre not defined)
                If currentLayout.Attributes("type").Value = "unit" Then
                    If Not currentLayout.Attributes("usn") Is Nothing Then

                        If Not currentLayout.Attributes("upos") Is Nothing Then

                            'Make sure the USN/vehicle position is a number between 1 and 5
                            If currentLayout.Attributes("usn").Value.StartsWith(fsgMonitorID & "-") Then

                                If currentLayout.Attributes("layout").Value <> "00000000" Then

                                    ' The usn has the form "<monitor ID>-N", and the implicit
                                    ' conversion turns the remainder into N. For monitor "A1" and
                                    ' usn "A1-3", iTempSN is 3. A non-numeric remainder throws,
                                    ' and the Catch below returns False.
                                    iTempSN = currentLayout.Attributes("usn").Value.Replace(fsgMonitorID & "-", "")

                                    If iTempSN >= 1 And iTempSN <= 5 Then

                                        'Need to convert to specific date/time format
                                        '12/25/2012 3:31:30 PM
                                        '2/25/2016 2:37:29 PM

                                        'NOTE: M=Month; m-Minute
                                        If DateTime.TryParse(currentLayout.Attributes("tstamp").Value, oCulture, DateTimeStyles.AssumeLocal, dTimestamp) Then

                                            XMLLayoutsItem = New XMLLayouts()

                                            XMLLayoutsItem.VehPos = currentLayout.Attributes("upos").Value
                                            XMLLayoutsItem.UnitSN = currentLayout.Attributes("usn").Value
                                            XMLLayoutsItem.UnitID = currentLayout.Attributes("uid").Value


                                            XMLLayoutsItem.RawLayout = currentLayout.Attributes("layout").Value

                                            'NOTE: Jun21: 
                                            'zentenor.xml file can have several layouts which
                                            'are technically the same layout, so we're just double checking only for the APPLICABLE tyres - through translating the layout
                                            XMLLayoutsItem.Layout = XMLLayoutsItem.RawLayout.Replace("0", "").Replace("6", "")

                                            XMLLayoutsItem.dTimestamp = dTimestamp

                                            'Builds a NEW list containing only RELEVANT layouts
                                            Dim XMLLayoutsCheck = flstLayouts.Where(Function(f) f.UnitSN = XMLLayoutsItem.UnitSN And (f.RawLayout = XMLLayoutsItem.RawLayout Or f.Layout = XMLLayoutsItem.Layout)).Count

                                            'If No entries found, add the NEW layout to the list
                                            If XMLLayoutsCheck = 0 Then
                                                flstLayouts.Add(XMLLayoutsItem)
                                            End If

                                        End If
                                    End If
                                End If
                            End If

                        End If

                    End If

                End If

            Next

            'Sort the layouts
            flstLayouts = flstLayouts.OrderBy(Function(f) f.VehPos).ThenBy(Function(f) f.UnitSN).ThenBy(Function(f) f.dTimestamp).ToList

        Catch ex As Exception

            gnErrWhere("ImportXML_VerifyLayouts()")
            bResult = False

        End Try


        Return bResult

    End Function


#End Region


End Class
