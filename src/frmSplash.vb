''' <summary>
''' When loaded, sets the app-starting busy cursor, which shows while the pointer is over this form.
''' </summary>
Public NotInheritable Class frmSplash

  Private Sub SplashScreen1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
    Me.Cursor = System.Windows.Forms.Cursors.AppStarting

  End Sub
End Class
