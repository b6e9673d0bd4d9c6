Partial Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shows one screen: "Download" (the welcome panel, where progress and status show),
    ''' "Settings" or "XMLVehicleLayoutNEW" (the vehicle layouts of an XML import).
    ''' </summary>
    Private Sub SetMode(ByVal i_sgMode As String)

        On Error GoTo SetMode_error

        ' The grid is filled before it is made visible, and only in the XML layouts mode. A mode
        ' string that matches none of the three names hides the grid and all three panels.
        If i_sgMode = "XMLVehicleLayoutNEW" Then FillXMLLayoutsGrid()
        grdVehLayouts.Visible = (i_sgMode = "XMLVehicleLayoutNEW")
        pnlXML_Layouts.Visible = (i_sgMode = "XMLVehicleLayoutNEW")
        pnlSettings.Visible = (i_sgMode = "Settings")
        pnlWelcome.Visible = (i_sgMode = "Download")
        ' Refresh repaints the form straight away instead of waiting for the next paint message,
        ' so the panel change shows at once.
        Me.Refresh()

        Exit Sub

SetMode_error:
        ' The requested mode is passed to the error report, so a failure can be traced to the
        ' screen that was asked for.
        gnErrWhere("SetMode()", Nothing, i_sgMode)
        Exit Sub
        Resume
    End Sub

    ''' <summary>
    ''' Loads the Settings screen's values from the current user's registry. Returns True when
    ''' saved settings were found; with none the defaults stay.
    ''' </summary>
    Private Function LoadSettings() As Boolean

        On Error GoTo LoadSettings_error

        ' Opened read-only with False. OpenSubKey returns Nothing when the key does not exist, and
        ' the check below relies on that.
        Dim regkey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(PPRO_REG_KEY, False)

        ' The defaults are set before the registry check so they show even when nothing was ever
        ' saved. cboCommPort gets no default here and keeps its current text.
        txtCommDelay.Text = "500"
        cboPressureUnit.Text = "PSI"
        cboTempUnit.Text = "C"
        cboAlarmHigh1.Text = "+24%"
        If regkey Is Nothing Then Return False

        'A value not saved keeps the default shown
        cboCommPort.Text = regkey.GetValue("CommPort", cboCommPort.Text)
        txtCommDelay.Text = regkey.GetValue("CommDelay", txtCommDelay.Text)
        cboPressureUnit.Text = regkey.GetValue("PressureUnit", cboPressureUnit.Text)
        cboTempUnit.Text = regkey.GetValue("TempUnit", cboTempUnit.Text)
        cboAlarmHigh1.Text = regkey.GetValue("AlarmHigh1", cboAlarmHigh1.Text)
        ' SaveSettings stores the checkboxes as the text "True" or "False", and CBool turns that
        ' text back into a Boolean.
        chkPromptToErase.Checked = CBool(regkey.GetValue("PromptToErase", chkPromptToErase.Checked))
        chkSyncDateAfterDownloadOrErase.Checked = CBool(regkey.GetValue("SyncDate", chkSyncDateAfterDownloadOrErase.Checked))
        regkey.Close()
        LoadSettings = True

        Exit Function

LoadSettings_error:
        ' After an error the result keeps its default of False, so the caller cannot tell a
        ' failure from having no saved settings.
        gnErrWhere("LoadSettings()")
        Exit Function
        Resume
    End Function

    Private Sub SaveSettings()

        On Error GoTo SaveSettings_error

        ' CreateSubKey opens the key for writing and creates it if it is missing, so the first
        ' save also works for a user with no saved settings.
        Dim regkey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.CreateSubKey(PPRO_REG_KEY)

        regkey.SetValue("CommPort", cboCommPort.Text)
        regkey.SetValue("CommDelay", txtCommDelay.Text)
        regkey.SetValue("PressureUnit", cboPressureUnit.Text)
        regkey.SetValue("TempUnit", cboTempUnit.Text)
        regkey.SetValue("AlarmHigh1", cboAlarmHigh1.Text)
        ' Written as Boolean text, which LoadSettings reads back with CBool.
        regkey.SetValue("PromptToErase", chkPromptToErase.Checked.ToString)
        regkey.SetValue("SyncDate", chkSyncDateAfterDownloadOrErase.Checked.ToString)
        regkey.Close()

        Exit Sub

SaveSettings_error:
        gnErrWhere("SaveSettings()")
        Exit Sub
        Resume
    End Sub

    ''' <summary>
    ''' The high pressure alert, e.g. "+24%", is the factor 1.24 that the warning rules use.
    ''' </summary>
    Private Sub cboAlarmHigh1_TextChanged(sender As Object, e As EventArgs) Handles cboAlarmHigh1.TextChanged
        ' Mid drops the first character, and Val reads the digits that follow. "+24%" gives
        ' Val("24%") = 24, so the factor is 1.24. "-10%" also loses its sign and gives 1.10, and
        ' empty text gives 1.0.
        ALARM_HIGH_1 = 1 + Val(Mid(cboAlarmHigh1.Text, 2)) / 100
    End Sub

    Private Sub frmMain_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Escape only sets the cancel flag, and only while busy. The report steps check
        ' fbCancelDownload and stop at their next check.
        If e.KeyCode = Keys.Escape AndAlso fbBusy Then fbCancelDownload = True
    End Sub

    Private Sub picDownloadTab_Click(sender As Object, e As EventArgs) Handles picDownloadTab.Click
        SetMode("Download")
    End Sub

    Private Sub picSettingsTab_Click(sender As Object, e As EventArgs) Handles picSettingsTab.Click
        SetMode("Settings")
    End Sub

    Private Sub picTab_MouseMove(sender As Object, e As MouseEventArgs) Handles picDownloadTab.MouseMove, picSettingsTab.MouseMove
        If Not fbBusy Then
            ' The hand cursor is set again on every mouse move, because Cursor.Current is not kept
            ' after the move. While busy, the cursor is left as it is.
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Hand
        End If
    End Sub

    Private Sub chkPromptToErase_Disposed(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

End Class
