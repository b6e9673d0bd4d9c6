Partial Class frmMain

    ' Opens an address in the user's browser or mail program; a failure is reported with the address asked for.
    Private Sub OpenSiteAddress(ByVal i_sgWhere As String, ByVal i_sgAddress As String)
        On Error GoTo OpenSiteAddress_Error
        ' A string given to Process.Start goes to the shell, which opens the default program for
        ' its scheme: the browser for http and the mail program for mailto.
        System.Diagnostics.Process.Start(i_sgAddress)
        Exit Sub
OpenSiteAddress_Error:
        ' i_sgWhere names the click handler, so the error report points at the link that failed
        ' rather than at this helper.
        gnErrWhere(i_sgWhere, Nothing, i_sgAddress)
        Exit Sub
        Resume
    End Sub

    Private Sub picVisitUs_Click(sender As Object, e As EventArgs) Handles picVisitUs.Click
        ' The VisitUs link and the VMC picture open the same site.
        OpenSiteAddress("picVisitUs_Click()", "http://" & QUALALIA_WWW)
    End Sub

    Private Sub picContactUs_Click(sender As Object, e As EventArgs) Handles picContactUs.Click
        ' The mailto: prefix makes the shell open a new message addressed to QUALALIA_EMAIL.
        OpenSiteAddress("picContactUs_Click()", "mailto:" & QUALALIA_EMAIL)
    End Sub

    ' The tooltip names the QUALALIA website.
    Private Sub picVMC_Click(sender As Object, e As EventArgs) Handles picVMC.Click
        OpenSiteAddress("picVMC_Click()", "http://" & QUALALIA_WWW)
    End Sub

    ' The banner comes from the support site and advertises its PressureAgent download page.
    Private Sub picBannerAd_Click(sender As Object, e As EventArgs) Handles picBannerAd.Click
        OpenSiteAddress("picBannerAd_Click()", "http://" & gsgQUALALIA_WWWDOMAIN & "/harborfleet_pressureagent_download.html")
    End Sub

    Private Sub cmdUpload_Click(sender As Object, e As EventArgs) Handles cmdUpload.Click
        Dim dialog As New OpenFileDialog()
        dialog.Title = "Upload File"
        If (dialog.ShowDialog() = Windows.Forms.DialogResult.OK) Then
            ' The text UploadFile returns is shown as the message. Nothing is uploaded when the
            ' dialog is cancelled.
            MsgBox(UploadFile(dialog.FileName, "http://" & gsgQUALALIA_WWWDOMAIN & "/VMC_support/upload.php", "file", "", ""), MsgBoxStyle.Information, "Upload")
        End If
    End Sub

    ' As picImport's: the _green image (VisitUs_green, ContactUs_green, Download_green) while the mouse is over it, _blue after.
    Private Sub picLink_MouseEnter(sender As Object, e As EventArgs) Handles picVisitUs.MouseEnter, picContactUs.MouseEnter, picDownload.MouseEnter
        If Not fbBusy Then
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Hand
            ' Mid(sender.Name, 4) drops the three-letter "pic" prefix, so picVisitUs becomes
            ' VisitUs and the resource VisitUs_green is loaded. sender is an Object, so Image is
            ' set late-bound.
            sender.Image = My.Resources.ResourceManager.GetObject(Mid(sender.Name, 4) & "_green")
        End If
    End Sub
    Private Sub picLink_MouseLeave(sender As Object, e As EventArgs) Handles picVisitUs.MouseLeave, picContactUs.MouseLeave, picDownload.MouseLeave
        If Not fbBusy Then
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            ' The same name stripping gives the _blue image, such as ContactUs_blue for
            ' picContactUs.
            sender.Image = My.Resources.ResourceManager.GetObject(Mid(sender.Name, 4) & "_blue")
        End If
    End Sub
    ''' <summary>
    ''' picBannerAd and picVMC are in this list only, so they get the hand cursor but no image swap.
    ''' </summary>
    Private Sub picLink_MouseMove(sender As Object, e As MouseEventArgs) Handles picVisitUs.MouseMove, picContactUs.MouseMove, picDownload.MouseMove, picBannerAd.MouseMove, picVMC.MouseMove
        If Not fbBusy Then
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Hand
        End If
    End Sub

End Class
