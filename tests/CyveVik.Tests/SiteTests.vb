Imports System.Drawing
Imports System.Net

''' <summary>
''' The support-site jobs against the stand-in (stubs/SupportSite/start.sh) on a free port, which the
''' registry value ALTERNATE WWW DOMAIN points the program at, as frmMain_Load reads it.
''' </summary>
Public Class SiteTests
    Implements IDisposable

    ''' <summary>
    ''' The program reads the site address from this value; the value it held before the test is
    ''' kept in fOldDomain and put back in Dispose.
    ''' </summary>
    Private Const KEY As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Tyre Database Systems\Settings"
    ''' <summary>
    ''' Each test instance gets its own folder, which is passed to the script; Received and the
    ''' upload test read back from it what the site stored.
    ''' </summary>
    Private ReadOnly fsgFolder As String = Path.Combine(Path.GetTempPath(), "SiteTests" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The program writes its record log next to its executable, and Dispose removes it so no test
    ''' starts with an old log.
    ''' </summary>
    Private ReadOnly fsgLog As String = Application.StartupPath & "\dl.log"
    ''' <summary>
    ''' Every site version is derived from this assembly version, so the tests follow whatever the
    ''' build number is.
    ''' </summary>
    Private ReadOnly fVersion As Version = GetType(CyveVik.frmMain).Assembly.GetName().Version
    ''' <summary>
    ''' Read when the instance is created, before any test changes the value.
    ''' </summary>
    Private ReadOnly fOldDomain As Object = My.Computer.Registry.GetValue(KEY, "ALTERNATE WWW DOMAIN", Nothing)
    Private fSite As Process
    Private fiPort As Integer

    Private Sub StartSite(ByVal i_sgVersion As String)
        ' The port is picked only once per instance, so a site restarted by a test listens on the
        ' same port and the registry value stays right.
        If fiPort = 0 Then
            ' Binding to port 0 lets the OS choose a free port; the listener is stopped right away
            ' so that the script can bind that port.
            Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
            l.Start()
            fiPort = CType(l.LocalEndpoint, IPEndPoint).Port
            l.Stop()
        End If
        ' The script is found by walking five folders up from the test output folder.
        Dim sgScript As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/SupportSite/start.sh")
        ' The arguments are the port, the version the site will report and the folder for received
        ' data; standard output is redirected so the next line can wait on it.
        fSite = Process.Start(New ProcessStartInfo("bash", """" & sgScript & """ " & fiPort & " " & i_sgVersion & " " & fsgFolder) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' ReadLine blocks until the script prints its first line, so the program is not pointed at
        ' a site that is not listening yet.
        fSite.StandardOutput.ReadLine() ' the site's first line: it listens
        ' Set here as well: Mono keeps the registry it has read in memory.
        My.Computer.Registry.SetValue(KEY, "ALTERNATE WWW DOMAIN", "127.0.0.1:" & fiPort)
    End Sub

    Private Sub StopSite()
        ' WaitForExit after Kill makes sure the process is gone before StartSite runs again on the
        ' same port.
        fSite.Kill()
        fSite.WaitForExit()
    End Sub

    Private Function Received() As String
        ' The files are joined in the order GetFiles returns them, so callers only test for counts
        ' and contained text.
        Return String.Join("", Directory.GetFiles(fsgFolder).Select(Function(s) File.ReadAllText(s)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A test may already have stopped the site itself.
        If Not fSite.HasExited Then StopSite()
        If fOldDomain Is Nothing Then
            ' When there was no earlier value, the whole key tree is removed instead of leaving
            ' the test address; False keeps a missing key from raising an error.
            My.Computer.Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Tyre Database Systems", False)
        Else
            My.Computer.Registry.SetValue(KEY, "ALTERNATE WWW DOMAIN", fOldDomain)
        End If
        If Directory.Exists(fsgFolder) Then Directory.Delete(fsgFolder, True)
        ' File.Delete raises no error when the log is already gone.
        File.Delete(fsgLog)
    End Sub

    <Theory>
    <InlineData(0, 0, 1, 0, True)>
    <InlineData(0, 0, 0, 1, False)>
    <InlineData(-1, 1, 1, 0, False)>
    Public Sub StartOffersTheDownloadOnlyForANewerMajorMinorOrBuild(ByVal i_iMajor As Integer, ByVal i_iMinor As Integer, ByVal i_iBuild As Integer, ByVal i_iRevision As Integer, ByVal i_bOffer As Boolean)
        StartSite((fVersion.Major + i_iMajor) & "." & (fVersion.Minor + i_iMinor) & "." & (fVersion.Build + i_iBuild) & "." & (fVersion.Revision + i_iRevision))
        ' Cancel answers the offer box; when no offer appears, WithForm clears the unused answer
        ' at the end.
        UI.Answers.Enqueue(DialogResult.Cancel)
        ' The banner comes from the site too: white, where the form's own is grey.
        UI.WithForm(Sub(f) Assert.Equal(Color.White.ToArgb(), CType(f.picBannerAd.Image, Bitmap).GetPixel(0, 0).ToArgb()))
        ' Exactly one box is expected when an offer is made and none otherwise.
        Assert.Equal(If(i_bOffer, 1, 0), UI.Messages.Count)
        If i_bOffer Then Assert.StartsWith("Get Latest Version: There is a newer version", UI.Messages(0))
    End Sub

    <Fact>
    Public Sub CallHomeTestPostsTheRecordAndDeletesTheLogEachTime()
        ' The site reports the program's own version, so no offer box appears.
        StartSite(fVersion.ToString())
        UI.WithForm(Sub(f)
                        For i As Integer = 1 To 3
                            UI.CallPrivate(f, "cmdCallHomeTest_Click", f.cmdCallHomeTest, EventArgs.Empty)
                            ' The log must be gone after each click, not just after the first.
                            Assert.False(File.Exists(fsgLog))
                        Next
                    End Sub)
        ' Splitting on the marker gives one more piece than there are records, so three clicks
        ' must yield 3.
        Assert.Equal(3, Received().Split({"AAAAAAAA|"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("|4|1|" & fVersion.ToString() & Environment.NewLine, Received())
    End Sub

    <Fact>
    Public Sub CallHomeKeepsTheLogWhileTheSiteIsDownAndTheTimerPostsItLater()
        StartSite(fVersion.ToString())
        UI.WithForm(Sub(f)
                        ' The site stops while the form is open, so the post inside CallHome
                        ' fails.
                        StopSite()
                        ' The failed post leaves the record in the log, starting with the id that
                        ' was passed.
                        UI.CallPrivate(f, "CallHome", "MON01", 6, False)
                        Assert.StartsWith("MON01|", File.ReadAllText(fsgLog))
                        ' The restart uses the same port, so the address in the registry is still
                        ' valid.
                        StartSite(fVersion.ToString())
                        ' CallHomeTimer takes one argument, passed here as Nothing; it posts the
                        ' record kept in the log.
                        UI.CallPrivate(f, "CallHomeTimer", New Object() {Nothing})
                    End Sub)
        Assert.False(File.Exists(fsgLog))
        Assert.Contains("MON01|", Received())
    End Sub

    <Fact>
    Public Sub UploadSendsThePickedFileAndShowsTheSitesAnswer()
        StartSite(fVersion.ToString())
        Dim sgFile As String = Path.Combine(Path.GetTempPath(), "upload.bin")
        ' The 256 bytes 0 to 255 hold every byte value, so the byte-by-byte comparison below
        ' catches any changed byte.
        File.WriteAllBytes(sgFile, Enumerable.Range(0, 256).Select(Function(i) CByte(i)).ToArray())
        ' The queued path answers the file dialog that the upload opens.
        UI.Answers.Enqueue(sgFile)
        UI.WithForm(Sub(f) UI.CallPrivate(f, "cmdUpload_Click", f.cmdUpload, EventArgs.Empty))
        ' The site stores the upload under a name ending in "_upload.bin"; Single also asserts
        ' that exactly one such file exists.
        Assert.Equal(File.ReadAllBytes(sgFile), File.ReadAllBytes(Directory.GetFiles(fsgFolder, "*_upload.bin").Single()))
        Assert.Equal({"Upload: Received upload.bin (256 bytes)"}, UI.Messages)
        File.Delete(sgFile)
    End Sub

    <Fact>
    Public Sub LinksAskForTheirAddressesAndHoverTurnsTheButtonsGreen()
        StartSite(fVersion.ToString())
        ' The top-left pixel of each image is compared as a quick check of which image is shown.
        Dim Pixel = Function(i As Image) CType(i, Bitmap).GetPixel(0, 0).ToArgb()
        UI.WithForm(Sub(f)
                        For Each pic As PictureBox In {f.picVisitUs, f.picContactUs, f.picVMC, f.picBannerAd}
                            ' Handler names are built from the control names; each click leaves a
                            ' box whose text ends with "Debug Code: " and the address.
                            UI.CallPrivate(f, pic.Name & "_Click", pic, EventArgs.Empty)
                        Next
                        Dim R = CyveVik.My.Resources.Resources.ResourceManager
                        For Each pic As PictureBox In {f.picVisitUs, f.picContactUs, f.picDownload}
                            UI.CallPrivate(f, "picLink_MouseEnter", pic, EventArgs.Empty)
                            ' Substring(3) drops the "pic" prefix, so picVisitUs is compared
                            ' against the resource VisitUs_green.
                            Assert.Equal(Pixel(R.GetObject(pic.Name.Substring(3) & "_green")), Pixel(pic.Image))
                            UI.CallPrivate(f, "picLink_MouseLeave", pic, EventArgs.Empty)
                            Assert.Equal(Pixel(R.GetObject(pic.Name.Substring(3) & "_blue")), Pixel(pic.Image))
                        Next
                    End Sub)
        ' Offset 12 is the length of "Debug Code: "; the four addresses follow the click order,
        ' and the banner's address points at the local site on fiPort.
        Assert.Equal({"http://www.harborfleet.example", "mailto:info@harborfleet.example", "http://www.harborfleet.example", "http://127.0.0.1:" & fiPort & "/harborfleet_pressureagent_download.html"},
                     UI.Messages.Select(Function(m) m.Substring(m.IndexOf("Debug Code: ") + 12)))
    End Sub

End Class
