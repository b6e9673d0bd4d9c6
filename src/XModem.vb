Namespace XModem1

    ''' <summary>
    ''' The XModem transfer that frmMain declares WithEvents; the download runs through
    ''' DownloadToAP3File_SR, so no member is called.
    ''' </summary>
    Public Class XModem
    End Class

End Namespace
