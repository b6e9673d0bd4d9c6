Imports System.IO.Ports
Imports System.Threading

''' <summary>
''' The device jobs against the device stand-in (stubs/Device/start.sh) on a pty, and the transfer's error paths
''' against a device this test plays on the other end of a pty pair. The process needs the pty shim preloaded
''' (LD_PRELOAD=stubs/Device/ptyshim.so), as the program does.
''' </summary>
Public Class DeviceTests
    Implements IDisposable

    ' Links of this process alone (the program lists /dev/ttyUSB*)
    Private Shared ReadOnly PORT As String = "/dev/ttyUSB9" & Process.GetCurrentProcess().Id, SILENT As String = PORT & "8", PLAYER As String = "/tmp/device-player" & PORT.Substring(12)
    ''' <summary>
    ''' The stub folder is found once for the whole class.
    ''' </summary>
    Private Shared ReadOnly sgDir As String = FindDir()
    ''' <summary>
    ''' These processes are killed and awaited in Dispose.
    ''' </summary>
    Private ReadOnly colProcs As New List(Of Process)
    ''' <summary>
    ''' GetTempFileName creates an empty file, which the constructor then fills.
    ''' </summary>
    Private ReadOnly sgAp3 As String = Path.GetTempFileName()
    ''' <summary>
    ''' With the upper bound given, the array holds 1024 header bytes, 60 records of 27 bytes and
    ''' one byte after them left at zero.
    ''' </summary>
    Private ReadOnly arrAp3(1024 + 60 * 27) As Byte

    Private Shared Function FindDir() As String
        Dim sgDir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(sgDir, "stubs/Device/start.sh"))
            ' TrimEnd drops a trailing slash so GetDirectoryName climbs one level instead of only
            ' removing that slash.
            sgDir = Path.GetDirectoryName(sgDir.TrimEnd("/"c))
        Loop
        Return Path.Combine(sgDir, "stubs/Device/")
    End Function

    Public Sub New()
        ' Monitor AB123 with positions 1-4, then 60 readings (two packets after the header) and the end mark
        Text.Encoding.ASCII.GetBytes("AB123" & Chr(15) & New String(Chr(0), 4) & "TRUCK 12        ").CopyTo(arrAp3, 0)
        For i As Integer = 0 To 3
            arrAp3(26 + 4 * i) = &HA
            arrAp3(29 + 4 * i) = i + 1
        Next
        For r As Integer = 0 To 59
            ' Each 27-byte record is the kind, six date bytes with minute r, then four positions
            ' of five bytes each.
            Dim arrRec() As Byte = {1, 26, 12, 15, 10, r, 0, 100, 20, 100, 0, 255, 98, 21, 100, 0, 255, 251, 255, 250, 0, 255, 254, 22, 100, 3, 255}
            arrRec.CopyTo(arrAp3, 1024 + 27 * r)
        Next
        File.WriteAllBytes(sgAp3, arrAp3)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p As Process In colProcs
            ' A process still running is killed by pid, then given up to 5 seconds to exit.
            If Not p.HasExited Then Process.Start("kill", CStr(p.Id)).WaitForExit()
            p.WaitForExit(5000)
        Next
        File.Delete(sgAp3)
    End Sub

    ' Starts socat (through start.sh for the stand-in) and waits for its link
    Private Sub Run(ByVal sgFile As String, ByVal sgArgs As String, ByVal sgLink As String)
        ' Deleting the link first keeps a link left by an earlier run from being taken as ready.
        File.Delete(sgLink)
        colProcs.Add(Process.Start(New ProcessStartInfo(sgFile, sgArgs) With {.UseShellExecute = False}))
        ' This waits at most 600 × 100 ms = 60 s, and Run returns whether or not the link has
        ' appeared.
        For i As Integer = 1 To 600
            If File.Exists(sgLink) Then Exit For
            Thread.Sleep(100)
        Next
    End Sub

    Private Sub StartDevice()
        Run("bash", sgDir & "start.sh " & sgAp3 & " " & PORT, PORT)
    End Sub

    ' A port whose other end, PLAYER, is the test's (or nobody's)
    Private Sub StartPair()
        ' Two linked raw ptys are created without echo. The program opens SILENT, while PLAYER is
        ' left to the test or to nobody.
        Run("socat", "PTY,link=" & SILENT & ",raw,echo=0 PTY,link=" & PLAYER & ",raw,echo=0", SILENT)
        Thread.Sleep(300)
    End Sub

    Private Shared Sub UsePort(ByVal f As CyveVik.frmMain, ByVal sgPort As String)
        f.txtCommDelay.Text = "200"
        f.cboCommPort.SelectedItem = sgPort
    End Sub

    Private Shared Sub Click(ByVal f As CyveVik.frmMain, ByVal sgHandler As String)
        UI.CallPrivate(f, sgHandler, f, EventArgs.Empty)
    End Sub

    Private Shared Function Said() As String
        ' The returned text is the last message after its first ": ".
        Return UI.Messages.Last().Substring(UI.Messages.Last().IndexOf(": ") + 2)
    End Function

    <Fact>
    Public Sub TestFindsTheDeviceAndShowsItsSettings()
        StartDevice()
        UI.WithForm(Sub(f)
                        UsePort(f, PORT)
                        Click(f, "cmdTest_Click")
                        Assert.Equal("ZenteNor device found", Said())
                        ' Only the date part is compared, formatted as a short date with
                        ' gNewCulture.
                        Assert.StartsWith("Current date is " & Today.ToString("d", CyveVik.gNewCulture), f.lblCurrentDate.Text)
                        Assert.Equal("Extra Status is currently Off", f.lblCurrentExtraStatus.Text)
                        Assert.Equal("0-99 minutes. Interval is currently 05 minutes", f.lblCurrentLoggingInterval.Text)
                    End Sub)
    End Sub

    <Fact>
    Public Sub AutoFindSelectsThePortThatAnswers()
        StartPair()
        StartDevice()
        UI.WithForm(Sub(f)
                        f.cboCommPort.Items.Clear()
                        ' SILENT is listed first, so auto-find has to pass over a port that never
                        ' answers.
                        f.cboCommPort.Items.AddRange({SILENT, PORT})
                        Click(f, "cmdAutoFind_Click")
                        Assert.Equal("ZenteNor device found on " & PORT, Said())
                        Assert.Equal(PORT, f.cboCommPort.Text)
                        ' With PORT removed, only the silent port is left to try.
                        f.cboCommPort.Items.Remove(PORT)
                        Click(f, "cmdAutoFind_Click")
                        Assert.Equal("ZenteNor device NOT found on any COM port", Said())
                    End Sub)
    End Sub

    <Fact>
    Public Sub SyncDateSetsTheDeviceClockToThePCs()
        StartDevice()
        Using sp As New SerialPort(PORT, 38400) With {.ReadTimeout = 5000}
            sp.Open()
            ' The device is sent "T", its prompt line is read, and then 200101120000 is written.
            ' Read as YYMMDDHHMMSS, that is 2020-01-01 12:00:00, the date checked on the next test
            ' click.
            sp.Write("T")
            sp.ReadLine()
            sp.Write("200101120000")
        End Using
        UI.WithForm(Sub(f)
                        UsePort(f, PORT)
                        Click(f, "cmdTest_Click")
                        Assert.StartsWith("Current date is " & New Date(2020, 1, 1, 12, 0, 0).ToString("g", CyveVik.gNewCulture), f.lblCurrentDate.Text)
                        Click(f, "cmdSetDate_Click")
                        ' Skip(1) passes over the message from cmdTest_Click.
                        Assert.Equal({"The date and time was successfully set", "The Date was synchronised with your computer clock."}, UI.Messages.Skip(1).Select(Function(s) s.Substring(s.IndexOf(": ") + 2)))
                        Assert.StartsWith("Current date is " & Today.ToString("d", CyveVik.gNewCulture), f.lblCurrentDate.Text)
                    End Sub)
    End Sub

    <Fact>
    Public Sub ToggleExtraStatusErasesAndFlipsIt()
        StartDevice()
        UI.WithForm(Sub(f)
                        UsePort(f, PORT)
                        Click(f, "cmdToggleExtraStatus_Click")
                        ' The first message is the confirmation question asked before the change
                        ' is made.
                        Assert.StartsWith("Are you sure you want to set Extra Status to 'On'?", UI.Messages(0).Substring(UI.Messages(0).IndexOf(": ") + 2))
                        Assert.Equal("Extra Status Storage is now 'On'", Said())
                        ' The file shrinks back to its 1024-byte header.
                        Assert.Equal(1024, New FileInfo(sgAp3).Length)
                        Click(f, "cmdTest_Click")
                        Assert.Equal("Extra Status is currently On", f.lblCurrentExtraStatus.Text)
                    End Sub)
    End Sub

    <Fact>
    Public Sub SetLoggingIntervalSetsSevenAndRefusesEmptyZeroAndHundred()
        StartDevice()
        UI.WithForm(Sub(f)
                        UsePort(f, PORT)
                        f.txtInterval.Text = "7"
                        Click(f, "cmdSetLoggingInterval_Click")
                        Assert.Equal("The Logging Interval was successfully set", Said())
                        ' Setting the interval also leaves only the 1024-byte header.
                        Assert.Equal(1024, New FileInfo(sgAp3).Length)
                        Assert.Equal("0-99 minutes. Interval is currently 07 minutes", f.lblCurrentLoggingInterval.Text)
                        For Each sgValue As String In {"", "0", "100"}
                            f.txtInterval.Text = sgValue
                            Click(f, "cmdSetLoggingInterval_Click")
                            ' An empty box gets its own message, while 0 and 100 are both refused
                            ' as out of range.
                            Assert.Equal(If(sgValue = "", "Please specify a logging interval first", "Please enter a valid logging interval and try again"), Said())
                        Next
                    End Sub)
    End Sub

    ' A device that gives no prompt, then (the test playing it) the date prompt but no menu to read the clock back from
    <Fact>
    Public Sub SetDateAndLoggingIntervalSayWhenTheDeviceDoesNotTakeThem()
        StartPair()
        Dim evDone As New ManualResetEventSlim
        Dim tDevice As Tasks.Task = Tasks.Task.Run(Sub()
                                                       Using sp As New SerialPort(PLAYER, 38400) With {.ReadTimeout = 60000}
                                                           sp.Open()
                                                           ' The player ignores everything up to its second
                                                           ' "T", answers only that one with the date prompt,
                                                           ' and then says nothing more.
                                                           Do Until sp.ReadByte() = AscW("T")
                                                           Loop
                                                           Do Until sp.ReadByte() = AscW("T")
                                                           Loop
                                                           sp.Write("Enter YYMMDDHHMMSS" & vbCrLf)
                                                           ' The port stays open until the form checks are done
                                                           ' and evDone is set.
                                                           evDone.Wait(60000)
                                                       End Using
                                                   End Sub)
        ' The pause gives the player time to open its end before the program writes.
        Thread.Sleep(500)
        UI.WithForm(Sub(f)
                        UsePort(f, SILENT)
                        f.txtInterval.Text = "7"
                        Dim arrArgs() As Object = {f.SerialPort1, ""}
                        Assert.False(UI.CallPrivate(f, "SetLoggingInterval", arrArgs))
                        ' After the call, arrArgs(1) holds the message, which the assertion reads
                        ' there.
                        Assert.Equal("The Logging Interval could not be set", arrArgs(1))
                        For i As Integer = 1 To 2
                            Assert.False(UI.CallPrivate(f, "SetDate", f.SerialPort1, False))
                            Assert.Equal("The date and time could not be set", Said())
                        Next
                    End Sub)
        ' The player is released and joined before the test ends.
        evDone.Set()
        tDevice.Wait()
    End Sub

    <Fact>
    Public Sub EraseMemoryEmptiesTheReadings()
        StartDevice()
        UI.WithForm(Sub(f)
                        UsePort(f, PORT)
                        Click(f, "cmdEraseMemory_Click")
                        Assert.Equal("The device's memory has been erased", Said())
                        ' Only the original header bytes remain.
                        Assert.Equal(arrAp3.Take(1024), File.ReadAllBytes(sgAp3))
                    End Sub)
    End Sub

    <Fact>
    Public Sub EachDeviceButtonWithoutAPortSaysToSelectOne()
        UI.WithForm(Sub(f)
                        f.cboCommPort.SelectedIndex = -1
                        ' Clearing both the selection and the text leaves no port named at all.
                        f.cboCommPort.Text = ""
                        For Each sgHandler As String In {"cmdSetDate_Click", "cmdToggleExtraStatus_Click", "cmdSetLoggingInterval_Click", "cmdEraseMemory_Click"}
                            Click(f, sgHandler)
                            Assert.Equal("Please select a COM Port and try again.", Said())
                        Next
                        ' cmdTest_Click reports a missing port with its own, different message.
                        Click(f, "cmdTest_Click")
                        Assert.Equal("Unable to initialize the device (No COM port specified). Please specify the COM Port in the Settings", Said())
                    End Sub)
    End Sub

    <Fact>
    Public Sub DownloadWritesTheDeviceFileOpensTheReportAndErasesOnYes()
        StartDevice()
        UI.WithForm(Sub(f)
                        UsePort(f, PORT)
                        f.chkPromptToErase.Checked = True
                        Dim sgReport As String = Microsoft.Office.Interop.Excel.Application.LastReportPath
                        Click(f, "cmdDownload_Click")
                        ' The erase prompt is the last message, and the erase checked below shows
                        ' it was answered yes.
                        Assert.Equal("Download complete." & vbNewLine & vbNewLine & "Do you want to erase the device's memory?", Said())
                        Assert.NotEqual(sgReport, Microsoft.Office.Interop.Excel.Application.LastReportPath)
                        Assert.Contains("AB123", File.ReadAllText(Microsoft.Office.Interop.Excel.Application.LastReportPath))
                        ' The saved file matches what the device was given except byte 1022, which
                        ' holds 5, where the import tests put the 5-minute interval.
                        arrAp3(1022) = 5
                        Assert.Equal(arrAp3, File.ReadAllBytes(UI.Field(f, "fsgImportFile")))
                        ' The device file shrinks back to its header, showing the erase ran.
                        Assert.Equal(1024, New FileInfo(sgAp3).Length)
                    End Sub)
    End Sub

    ' The device this test plays sends the header packet (1024 zeros: CRC 0) first with a wrong CRC, then right, then EOT
    <Fact>
    Public Sub TransferNaksABadPacketAndTakesItResent()
        StartPair()
        Dim colGot As New List(Of Integer)
        Dim tDevice As Tasks.Task = Tasks.Task.Run(Sub()
                                                       Using sp As New SerialPort(PLAYER, 38400) With {.ReadTimeout = 20000}
                                                           sp.Open()
                                                           ' The 1029-byte packet is STX (2), block 1, 1024
                                                           ' zero data bytes and two CRC bytes. Setting the
                                                           ' last byte to 1 makes the first copy's CRC wrong.
                                                           Dim arrPkt(1028) As Byte
                                                           arrPkt(0) = 2
                                                           arrPkt(1) = 1
                                                           arrPkt(1028) = 1
                                                           colGot.Add(sp.ReadByte())
                                                           sp.Write(arrPkt, 0, 1029)
                                                           ' The program is expected to NAK (21) the bad
                                                           ' packet.
                                                           colGot.Add(sp.ReadByte())
                                                           ' Resent with CRC 0, the packet should be ACKed (6),
                                                           ' and the EOT (4) after it should be ACKed as well.
                                                           arrPkt(1028) = 0
                                                           sp.Write(arrPkt, 0, 1029)
                                                           colGot.Add(sp.ReadByte())
                                                           sp.Write({4}, 0, 1)
                                                           colGot.Add(sp.ReadByte())
                                                       End Using
                                                   End Sub)
        Thread.Sleep(500)
        UI.WithForm(Sub(f)
                        UsePort(f, SILENT)
                        Dim arrArgs() As Object = {""}
                        Assert.True(UI.CallPrivate(f, "DownloadToAP3File_SR", arrArgs))
                        ' The saved file holds exactly the one packet's 1024 zero bytes.
                        Assert.Equal(New Byte(1023) {}, File.ReadAllBytes(UI.Field(f, "fsgImportFile")))
                    End Sub)
        tDevice.Wait()
        ' The bytes the program sent are, in order: "C" to start, NAK, ACK, ACK.
        Assert.Equal({AscW("C"), 21, 6, 6}, colGot)
    End Sub

    <Fact>
    Public Sub TransferWithoutAnswerEndsWithTheProgramsMessage()
        StartPair()
        UI.WithForm(Sub(f)
                        UsePort(f, SILENT)
                        Dim arrArgs() As Object = {""}
                        ' Nothing opens PLAYER here, so no byte ever comes back and the call
                        ' returns False with its message in arrArgs(0).
                        Assert.False(UI.CallPrivate(f, "DownloadToAP3File_SR", arrArgs))
                        Assert.Equal("The 'data buffer' is empty. Aborting.", arrArgs(0))
                    End Sub)
    End Sub

End Class
