' Stand-in for the support site: answers what the program asks of it on 127.0.0.1:<port>.
'   GET  /support/getCurrentVersion.php?sn=PRESSUREAGENT  -> the latest version given at start
'   GET  /VMC_support/PressureAgentImages/default.png     -> a blank placeholder banner
'   POST /VMC_support/checkForCriticalUpdates.php (CallHome) and /VMC_support/upload.php (cmdUpload):
'        multipart/form-data; each file part is kept in the folder given at start, answer 200 with a short text.
' Usage: mono SupportSite.exe <port> <latest version> <folder>
Imports System.IO
Imports System.Net
Imports System.Text

Module SupportSite
    Sub Main(ByVal args As String())
        Dim sgFolder As String = Path.GetFullPath(args(2))
        Directory.CreateDirectory(sgFolder)
        ' Numbered on from what the folder holds, so a restarted site overwrites no earlier post.
        Dim iCount As Integer = Directory.GetFiles(sgFolder).Length
        Dim msPng As New MemoryStream
        Using bmp As New Drawing.Bitmap(125, 302)
            Drawing.Graphics.FromImage(bmp).Clear(Drawing.Color.White)
            bmp.Save(msPng, Drawing.Imaging.ImageFormat.Png)
        End Using
        Dim oListener As New HttpListener
        oListener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        oListener.Start()
        Console.WriteLine("Support site on 127.0.0.1:" & args(0) & ", latest version " & args(1) & ", posts kept in " & sgFolder)
        Do
            Dim oCtx As HttpListenerContext = oListener.GetContext()
            Dim oReq As HttpListenerRequest = oCtx.Request
            Dim arrOut As Byte() = Nothing, sgOut As String = Nothing
            Select Case oReq.HttpMethod & " " & oReq.Url.AbsolutePath
                Case "GET /support/getCurrentVersion.php"
                    If oReq.QueryString("sn") = "PRESSUREAGENT" Then sgOut = args(1)
                Case "GET /VMC_support/PressureAgentImages/default.png"
                    arrOut = msPng.ToArray()
                    oCtx.Response.ContentType = "image/png"
                Case "POST /VMC_support/checkForCriticalUpdates.php", "POST /VMC_support/upload.php"
                    ' Latin-1 keeps every byte as one character, so file parts come back unchanged.
                    Dim oLatin As Encoding = Encoding.GetEncoding(28591)
                    Dim msBody As New MemoryStream
                    oReq.InputStream.CopyTo(msBody)
                    Dim sgBody As String = oLatin.GetString(msBody.ToArray())
                    Dim sgBoundary As String = oReq.ContentType.Substring(oReq.ContentType.IndexOf("boundary=") + 9)
                    sgOut = ""
                    For Each sgPart As String In sgBody.Split({"--" & sgBoundary}, StringSplitOptions.None)
                        Dim iHead As Integer = sgPart.IndexOf(vbCrLf & vbCrLf), iName As Integer = sgPart.IndexOf("filename=""")
                        If iHead < 0 Then Continue For
                        If iName < 0 OrElse iName > iHead Then
                            sgOut &= sgPart.Substring(0, iHead).Split(""""c)(1) & "=" & sgPart.Substring(iHead + 4).TrimEnd(vbCr, vbLf) & " "
                            Continue For
                        End If
                        ' The program may send a whole Windows or Unix path as the file name.
                        Dim sgName As String = sgPart.Substring(iName + 10, sgPart.IndexOf("""", iName + 10) - iName - 10)
                        sgName = sgName.Substring(sgName.LastIndexOfAny({"/"c, "\"c}) + 1)
                        Dim sgData As String = sgPart.Substring(iHead + 4, sgPart.Length - iHead - 6)
                        iCount += 1
                        File.WriteAllBytes(Path.Combine(sgFolder, iCount.ToString("000") & "_" & sgName), oLatin.GetBytes(sgData))
                        sgOut &= "Received " & sgName & " (" & sgData.Length & " bytes)"
                    Next
            End Select
            If sgOut IsNot Nothing Then arrOut = Encoding.UTF8.GetBytes(sgOut)
            oCtx.Response.StatusCode = If(arrOut Is Nothing, 404, 200)
            If arrOut IsNot Nothing Then
                ' With a length, an HTTP/1.0 keep-alive client (UploadFile) knows where the answer ends.
                oCtx.Response.ContentLength64 = arrOut.Length
                oCtx.Response.OutputStream.Write(arrOut, 0, arrOut.Length)
            End If
            oCtx.Response.Close()
            Console.WriteLine(oReq.HttpMethod & " " & oReq.Url.PathAndQuery & " -> " & oCtx.Response.StatusCode & " " & sgOut)
        Loop
    End Sub
End Module
