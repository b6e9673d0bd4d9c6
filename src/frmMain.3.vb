Imports System.IO.Ports
Imports System.Xml.Serialization

Partial Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

    Private Sub chkPromptToErase_Disposed(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

End Class
