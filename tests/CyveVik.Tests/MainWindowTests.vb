''' <summary>
''' Checks the main window's start-up screen, its saved settings and its tab and Escape handling,
''' each test running a real window through UI.WithForm. ForgetSettings removes the current user's
''' settings key, so a window that follows sees no saved settings. Closing a window is what stores
''' the settings, because the next window shown then reads them back. Private handlers and fields
''' are reached by reflection through UI.CallPrivate, UI.Field and UI.SetField, and the tests run
''' one at a time because the assembly turns off parallel runs.
''' </summary>
Public Class MainWindowTests

    Private Shared Sub ForgetSettings()
        ' Passing False means a missing key raises no error, so this also works on a first run.
        My.Computer.Registry.CurrentUser.DeleteSubKeyTree(CyveVik.PPRO_REG_KEY, False)
    End Sub

    <Fact>
    Public Sub OpensSettingsWithoutSavedSettingsAndDownloadWithThem()
        ForgetSettings()
        UI.WithForm(Sub(f)
                        Assert.True(f.pnlSettings.Visible)
                        Assert.False(f.pnlWelcome.Visible)
                        Assert.Equal("500", f.txtCommDelay.Text)
                        Assert.StartsWith("HarborFleet PressureAgent v", f.Text)
                    End Sub)
        ' UI.Messages holds only the dialogs from the last WithForm run, so this shows that no
        ' error box appeared while the window opened.
        Assert.DoesNotContain(UI.Messages, Function(m) m.StartsWith("A Error Occurred"))
        ' A window closed without any edits must still leave settings behind, since the next
        ' window opens on the download panel instead of settings.
        UI.WithForm(Sub(f) f.Close())
        UI.WithForm(Sub(f)
                        Assert.True(f.pnlWelcome.Visible)
                        Assert.False(f.pnlSettings.Visible)
                    End Sub)
    End Sub

    <Fact>
    Public Sub SettingsSavedAreLoadedInANewWindow()
        ForgetSettings()
        UI.WithForm(Sub(f)
                        f.txtCommDelay.Text = "750"
                        f.cboPressureUnit.Text = "BAR"
                        f.cboTempUnit.Text = "F"
                        f.cboAlarmHigh1.Text = "+33%"
                        f.chkPromptToErase.Checked = False
                        f.chkSyncDateAfterDownloadOrErase.Checked = False
                        f.Close()
                    End Sub)
        UI.WithForm(Sub(f)
                        Assert.Equal("750", f.txtCommDelay.Text)
                        Assert.Equal("BAR", f.cboPressureUnit.Text)
                        Assert.Equal("F", f.cboTempUnit.Text)
                        Assert.Equal("+33%", f.cboAlarmHigh1.Text)
                        ' The "+33%" choice is kept in the private field as the factor 1.33, which
                        ' is compared to three decimal places.
                        Assert.Equal(1.33F, CSng(UI.Field(f, "ALARM_HIGH_1")), 3)
                        Assert.False(f.chkPromptToErase.Checked)
                        Assert.False(f.chkSyncDateAfterDownloadOrErase.Checked)
                    End Sub)
        ' Clears the saved values so that 750, BAR and the rest do not carry over into other
        ' tests.
        ForgetSettings()
    End Sub

    <Fact>
    Public Sub TabsSwitchScreensAndEscCancelsOnlyWhileBusy()
        UI.WithForm(Sub(f)
                        ' The tab handlers are private, so they are called by name with the
                        ' picture box as sender.
                        UI.CallPrivate(f, "picSettingsTab_Click", f.picSettingsTab, EventArgs.Empty)
                        Assert.True(f.pnlSettings.Visible)
                        Assert.False(f.pnlWelcome.Visible)
                        UI.CallPrivate(f, "picDownloadTab_Click", f.picDownloadTab, EventArgs.Empty)
                        Assert.True(f.pnlWelcome.Visible)
                        Assert.False(f.pnlSettings.Visible)

                        ' With fbBusy False, Escape must leave fbCancelDownload unset.
                        UI.CallPrivate(f, "frmMain_KeyDown", f, New KeyEventArgs(Keys.Escape))
                        Assert.False(UI.Field(f, "fbCancelDownload"))
                        ' Makes the form look as if a download is running, so that Escape now
                        ' raises the cancel flag.
                        UI.SetField(f, "fbBusy", True)
                        UI.CallPrivate(f, "frmMain_KeyDown", f, New KeyEventArgs(Keys.Escape))
                        Assert.True(UI.Field(f, "fbCancelDownload"))
                        ' Cleared again before WithForm disposes the form.
                        UI.SetField(f, "fbBusy", False)
                    End Sub)
    End Sub

End Class
