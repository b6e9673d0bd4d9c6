' This partial form's support code covers five jobs: sending a file as a multipart/form-data POST,
' writing numbered lines to the form's log file, loading a web image into a PictureBox, handling
' the XML layout-import buttons, and the "call home" report. Applying layouts turns the chosen
' rows of grdVehLayouts into XMLLayouts records, replaces flstLayouts with them, switches to
' Download mode and then runs the import handler. Cancelling clears flstLayouts and flstPositions
' and returns to Settings mode. CallHome appends a record to dl.log next to the executable and
' posts that file, deleting it only after a successful post. WriteToLog and WriteToLogOLD share
' fLogFile and the running line counter flLine, and frmMain_Closing closes the file.
Imports System
Imports System.IO
Imports System.Collections
Imports Microsoft.Win32
Imports System.Xml
Imports System.Text
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Collections.Generic
Imports System.Drawing.Graphics
Imports System.Drawing.Drawing2D
Imports System.Threading
Partial Friend Class frmMain
    Inherits System.Windows.Forms.Form



    ''' <summary>
    ''' One vehicle layout. btnXML_ApplyLayout_Click matches records on UnitSN, VehPos and Layout to
    ''' carry RawLayout over from the existing flstLayouts.
    ''' </summary>
    Public Class XMLLayouts
        Property VehPos As Integer = 0
        Property UnitSN As String = Nothing
        Property UnitID As String = Nothing
        Property UnitSA As Integer = 0
        Property Layout As String = Nothing
        Property RawLayout As String = Nothing
        Property dTimestamp As Date = Nothing
        Property Count As Integer = 0
    End Class

    ''' <summary>
    ''' One per-tyre record keyed by unit serial, axle and tyre, with the last readings kept as
    ''' strings; here it is only cleared by the cancel button.
    ''' </summary>
    Public Class XMLPositions
        Property UnitSN As String = Nothing
        Property Axle As Integer = 0
        Property Tyre As Integer = 0
        Property TyrePosition As String = Nothing
        Property sgLastPressure As String = Nothing
        Property sgLastRefPressure As String = Nothing
        Property sgLastTemp As String = Nothing
        Property sgLastFault As String = Nothing
        Property sgLastSignal As String = Nothing
    End Class

    ''' <summary>
    ''' Builds a single-part multipart body by hand: the part header, then the file streamed in
    ''' chunks, then the closing boundary. It returns the response text. On any error it returns
    ''' UploadFile, which is still Nothing unless the response had already been read.
    ''' </summary>
    Public Function UploadFile(ByVal strUploadfile As String, ByVal url As String, ByVal fileFormName As String, ByVal contenttype As String, ByVal querystring As String) As String
        Dim fstream As FileStream
        Dim requestStream As Stream
        Dim boundarystring As String

        On Error GoTo Err_UploadFile

        ' For a String, "= Nothing" is also true for "", so both a null and an empty name fall
        ' back to "file".
        If fileFormName = Nothing OrElse fileFormName.Length = 0 Then fileFormName = "file"
        If contenttype = Nothing OrElse contenttype.Length = 0 Then contenttype = "application/octet-stream"

        ' The "?" is always added, so an empty querystring still yields a URL ending in "?".
        Dim _url As New Uri(url + "?" + querystring)

        Dim strBoundary As String = System.DateTime.Now.Ticks.ToString("x")
        ' The boundary is the tick count in hex, padded on the left with dashes to 39 characters.
        ' For example, a 15-digit hex value gets 24 dashes in front of it.
        boundarystring = StrDup(39 - strBoundary.Length, "-") + strBoundary

        Dim request As Net.HttpWebRequest = CType(WebRequest.Create(_url), HttpWebRequest)

        request.Referer = "PressureAgent"
        request.Headers.Add("Accept-Language", "en-us")
        request.ContentType = "multipart/form-data; boundary=" + boundarystring
        request.UserAgent = "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1; .NET CLR 1.0.3705; .NET CLR 1.1.4322)"
        request.KeepAlive = True
        request.Timeout = 5 * 60 * 1000 ' 5 minute timeout
        request.ReadWriteTimeout = 5 * 60 * 1000
        request.Headers.Add("Cache-Control", "no-cache")

        request.Method = "POST"
        request.ProtocolVersion = HttpVersion.Version10
        ' A 3xx reply is not followed, so the reply's own body is what gets read.
        request.AllowAutoRedirect = False

        Dim postHeader As New StringBuilder
        postHeader.Append("--")
        postHeader.Append(boundarystring)
        postHeader.Append(vbCrLf)
        postHeader.Append("Content-Disposition: form-data; name=")
        postHeader.Append(Chr(34))
        postHeader.Append(fileFormName)
        postHeader.Append(Chr(34))
        postHeader.Append("; filename=")
        postHeader.Append(Chr(34))
        postHeader.Append(Path.GetFileName(strUploadfile))
        postHeader.Append(Chr(34))
        postHeader.Append(vbCrLf)
        postHeader.Append("Content-Type: ")
        postHeader.Append(contenttype)
        postHeader.Append(vbCrLf)
        postHeader.Append(vbCrLf)

        Dim postHeaderBytes As Byte() = Encoding.ASCII.GetBytes(postHeader.ToString)
        ' The trailing "--" makes this the closing boundary that ends the body.
        Dim boundarybytes As Byte() = Encoding.ASCII.GetBytes(vbCrLf + "--" + boundarystring + "--" + vbCrLf)

        fstream = New FileStream(strUploadfile, FileMode.Open, FileAccess.Read)

        ' This must equal exactly the bytes written below, in order: header, file, trailer.
        ' Changing any piece without changing this sum makes the request fail.
        request.ContentLength = postHeaderBytes.Length + fstream.Length + boundarybytes.Length

        ' send request stream first
        requestStream = request.GetRequestStream()
        requestStream.Write(postHeaderBytes, 0, postHeaderBytes.Length)

        Dim buff As Byte()
        ' Math.Min gives the array's upper bound, so the buffer holds at most 4096 bytes. For an
        ' empty file it is one byte long, the first Read returns 0 and the loop ends.
        buff = New [Byte](Math.Min(4095, fstream.Length)) {}
        ' Starting at 1 makes the loop read at least once.
        Dim bytesRead As Int32 = 1 ' sanity - prime the pump

        Do While (bytesRead <> 0)
            bytesRead = fstream.Read(buff, 0, buff.Length)
            If bytesRead <> 0 Then requestStream.Write(buff, 0, bytesRead)
        Loop

        requestStream.Write(boundarybytes, 0, boundarybytes.Length)
        requestStream.Close()

        Dim wr As WebResponse = request.GetResponse
        Dim responseStream As Stream = wr.GetResponseStream
        Dim responseReader As New StreamReader(responseStream)

        ' Assigning to the function name sets the value that both the normal path and the error
        ' path return.
        UploadFile = responseReader.ReadToEnd()

        fstream.Close()
        requestStream.Close()
        wr.Close()
        responseStream.Close()
        responseReader.Close()

        Return UploadFile

Err_UploadFile:
        If Debugger.IsAttached Then Debugger.Break()
        ' An error status comes as a WebException that holds the response; On Error below clears Err.
        Dim exUpload As Exception = Err.GetException()

        ' Resume Next makes each close best-effort. Objects that were never created, such as wr
        ' when the failure came before the response, raise errors that are skipped. The cast below
        ' is likewise skipped when the error was not a WebException.
        On Error Resume Next
        fstream.Close()
        requestStream.Close()
        wr.Close()
        CType(exUpload, WebException).Response.Close()
        Return UploadFile
        Resume
    End Function
    ''' <summary>
    ''' Lets the user pick one .ap3 file and hands its path to DoDownload.
    ''' </summary>
    Private Sub mnuBrowseAP3File_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuBrowseAP3File.Click

        Dim dialog As New OpenFileDialog()
        dialog.Title = "Open AP3 File"
        dialog.Filter = "AP3 files (*.ap3)|*.ap3"
        dialog.FilterIndex = 2
        dialog.Multiselect = False
        If (dialog.ShowDialog() = Windows.Forms.DialogResult.OK) Then
            DoDownload(dialog.FileName)
        End If

    End Sub
    ' Logs program behaviour
#Region "Logging"
    ''' <summary>
    ''' First tries to enumerate the output as bytes, writing each as a decimal followed by a space.
    ''' For example, with flLine 7, prefix "RX: " and bytes {1, 255}, it writes "7) RX: 1 255". If
    ''' that enumeration throws, it writes the output's ToString instead.
    ''' </summary>
    Private Sub WriteToLogOLD(ByVal i_oOutput As Object, ByVal i_sgPrefix As String)
        Dim sgOutput As String, b As Byte

        Try
            If (fbEnableLogging And Not fLogFile Is Nothing) Then

                If (flLine = 3) Then

                End If

                sgOutput = ""

                ' Convert numeric byte stream array
                Try

                    For Each b In i_oOutput
                        sgOutput = sgOutput & CStr(b) & " "
                    Next

                    fLogFile.WriteLine(flLine.ToString & ") " & i_sgPrefix & sgOutput.TrimEnd)

                Catch ex As Exception

                    Try
                        fLogFile.WriteLine(flLine.ToString & ") " & i_sgPrefix & i_oOutput.ToString)

                    Catch ex2 As Exception
                        ' Leave, can't log it (this time)

                    End Try


                End Try

                ' The counter advances even when both writes failed, so the numbers count attempts
                ' rather than written lines.
                flLine += 1

            End If

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Writes "N) text" using flLine. If the write throws, for instance because the output is
    ''' Nothing, it writes that exception's stack trace under the same number instead.
    ''' </summary>
    Private Sub WriteToLog(ByVal i_oOutput As Object)

        Try
            If (fbEnableLogging And Not fLogFile Is Nothing) Then

                Try
                    fLogFile.WriteLine(flLine.ToString & ") " & i_oOutput.ToString)

                Catch ex As Exception
                    Try
                        fLogFile.WriteLine(flLine.ToString & ") Error writing log: " & ex.StackTrace.ToString)
                    Catch ex2 As Exception
                        ' Leave, can't log it (this time)
                    End Try

                End Try

                flLine += 1

            End If

        Catch
            ' Leave, can't log it (this time)

        End Try

    End Sub
#End Region

    Public Function LoadWebImageToPictureBox(pb As PictureBox, ImageURL As String) As Boolean
        Dim FullImageURL As String = Trim(ImageURL)
        Try
            ' if url image path doesn't start with http add it
            If FullImageURL.ToLower.StartsWith("http://") = False And FullImageURL.ToLower.StartsWith("https://") = False Then
                FullImageURL = "http://" + FullImageURL
            End If

            Dim wc As New WebClient
            ' The stream stays open because an Image made by Image.FromStream needs its stream for
            ' as long as the image lives.
            Dim ms As New MemoryStream(wc.DownloadData(FullImageURL))
            pb.Image = Image.FromStream(ms)

            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Has no Handles clause and is reached through btnXML_CancelImport_Click. It hides the
    ''' progress and status controls and restores the import icon. Refresh repaints at once, before
    ''' the mode change.
    ''' </summary>
    Private Sub btnCancelImportXML_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ProgressBar1.Visible = False
        lblEscape.Visible = False
        picConnectWarning.Visible = True
        lblStatus.Text = ""
        lblStatus.Visible = False
        picImport.Image = My.Resources.FileImport_blue
        Me.Refresh()

        SetMode("Download")
    End Sub

    ''' <summary>
    ''' Grid column 0 holds the vehicle position as its first comma-separated item, column 2 the
    ''' chosen layout, column 4 the serial and column 5 the unit ID.
    ''' </summary>
    Private Sub btnXML_ApplyLayout_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnXML_ApplyLayout.Click

        Dim newLayout As XMLLayouts
        Dim sContents As String
        Dim lstTemp As New List(Of XMLLayouts)

        Try
            For Each row As DataGridViewRow In grdVehLayouts.Rows
                With row
                    If (Not .Cells(2).Value Is Nothing) Then
                        sContents = .Cells(2).Value.ToString.Replace(" x ", "")
                        ' The cleanup strips " x " and any " (found N times)" suffix: "4 x 2
                        ' (found 3 times)" becomes "42". Rows left empty or reading "Do Not
                        ' Import" are skipped.
                        sContents = Regex.Replace(sContents, " \(found \d+ times\)", "")

                        If (sContents.Length > 0) Then
                            If (sContents <> "Do Not Import") Then
                                newLayout = New XMLLayouts
                                ' "3,Trailer" gives 3. A non-numeric item throws, which is
                                ' reported via gnErrWhere, and flstLayouts stays unchanged because
                                ' it is replaced only after the loop.
                                newLayout.VehPos = CInt(.Cells(0).Value.ToString.Split(",")(0))
                                newLayout.UnitSN = .Cells(4).Value.ToString
                                newLayout.UnitID = .Cells(5).Value.ToString
                                newLayout.Layout = sContents

                                ' Attempts to find the RawLayout from XML to re-inject to server later
                                Dim layouts = (From l In flstLayouts Where l.UnitSN = newLayout.UnitSN AndAlso l.VehPos = newLayout.VehPos AndAlso l.Layout = newLayout.Layout)
                                ' The lookup runs against the old flstLayouts, so it must happen
                                ' before the list is replaced below. RawLayout is copied only on a
                                ' single match; zero or several matches leave it Nothing.
                                If (layouts.Count() = 1) Then
                                    newLayout.RawLayout = layouts(0).RawLayout
                                End If

                                lstTemp.Add(newLayout)
                            End If
                        End If
                    End If

                End With
            Next

            ' Only a non-empty selection replaces the list. The flag is set before picImport_Click
            ' runs, and "#If 1" means the call is always compiled.
            If (lstTemp.Count > 0) Then
                flstLayouts = lstTemp
                SetMode("Download")

                fbBtnApplyXMLLayoutClicked = True
#If 1 Then
                picImport_Click(btnXML_ApplyLayout, Nothing)
#End If
            Else
                MsgBox("Please select 1 or more layouts and try again.", MsgBoxStyle.Information, "Confirm Vehicle Layout")

            End If

        Catch ex As Exception
            Call gnErrWhere("btnXML_ApplyLayout_Click()", ex, "")

        End Try

    End Sub


    ''' <summary>
    ''' The helper sets Download mode, but SetMode("Settings") runs last and wins. Both lists and
    ''' the apply flag are reset, so a later import starts empty.
    ''' </summary>
    Private Sub btnXML_CancelImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnXML_CancelImport.Click

        btnCancelImportXML_Click(sender, e)
        flstLayouts.Clear()
        flstPositions.Clear()

        fbBtnApplyXMLLayoutClicked = False

        SetMode("Settings")

    End Sub

    ''' <summary>
    ''' When a monitor ID is given, this appends "id|Unix seconds|sensor count|1 or
    ''' 0|major.minor.build.revision" to dl.log. For example, the test button writes
    ''' "AAAAAAAA|&lt;seconds&gt;|4|1|&lt;version&gt;". With no ID it only posts whatever the file
    ''' already holds.
    ''' </summary>
    Private Sub CallHome(Optional ByVal i_sgMonitorID As String = "", Optional ByVal i_iNumSensors As Integer = 0, Optional ByVal i_bIsPulse As Boolean = False)
        Dim result As Boolean, nv As System.Collections.Specialized.NameValueCollection

        Try

            result = True

            'Post file to server
            Dim file_data As Byte() = Nothing
            Dim response As String = ""
            Dim sFileName As String = ""

            'Logging the Call Home log locally
            sFileName = Application.StartupPath
            ' Mid checks the last character so that exactly one backslash joins the folder and
            ' "dl.log".
            sFileName = sFileName & IIf(Mid(sFileName, Len(sFileName), 1) = "\", "", "\") & "dl.log"

            If (i_sgMonitorID.Length > 0) Then
                Try

                    Dim outFile1 As New System.IO.StreamWriter(sFileName, True, fEncoding)
                    outFile1.WriteLine(i_sgMonitorID & "|" & _
                                        CInt((DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0)).TotalSeconds) & "|" & _
                                        i_iNumSensors & "|" & _
                                        IIf(i_bIsPulse, "1", "0") & "|" & _
                                        My.Application.Info.Version.Major & "." & _
                                        My.Application.Info.Version.Minor & "." & _
                                        My.Application.Info.Version.Build & "." & _
                                        My.Application.Info.Version.Revision)

                    outFile1.Close()

                Catch ex As Exception
                End Try

            End If

            Try
                If IO.File.Exists(sFileName) Then

                    nv = New System.Collections.Specialized.NameValueCollection
                    nv.Add("sn", "PRESSUREAGENT")
                    ' The Boolean from HttpUploadFile decides deletion. Only a WebException is
                    ' caught here; any other exception reaches the outer Catch and also skips the
                    ' delete.
                    result = HttpUploadFile("http://" & gsgQUALALIA_WWWDOMAIN & "/VMC_support/checkForCriticalUpdates.php", sFileName, "file", "text/plain", nv, 10)

                Else
                    result = False

                End If

            Catch ex As WebException
                result = False

            End Try

            ' Delete log file after posting
            If (result) Then
                Try
                    IO.File.Delete(sFileName)

                Catch
                End Try
            End If

        Catch
            ' Leave, can't log it (this time)

        End Try

    End Sub

    ''' <summary>
    ''' Takes a single Object argument, the shape of a TimerCallback, and calls CallHome with no ID,
    ''' so it only resends what dl.log already holds.
    ''' </summary>
    Private Sub CallHomeTimer(ByVal stateInfo As Object)
        CallHome()

    End Sub

    ''' <summary>
    ''' Writes a fixed record (ID "AAAAAAAA", 4 sensors, pulse flag 1) and then posts the file.
    ''' </summary>
    Private Sub cmdCallHomeTest_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCallHomeTest.Click
        CallHome("AAAAAAAA", 4, True)

    End Sub

    ''' <summary>
    ''' Uses the same condition as the log writers. fLogFile is closed but not cleared, so later
    ''' writes throw inside their Try blocks and are dropped.
    ''' </summary>
    Private Sub frmMain_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If (fbEnableLogging And Not fLogFile Is Nothing) Then fLogFile.Close()

    End Sub

End Class
