' Shared helpers for the application: error message boxes, string and buffer helpers, pressure and
' temperature conversion, switching the thread culture to an Excel instance's UI language, reading
' a locale's short date pattern through kernel32, and two web tasks, a version check and a
' multipart file upload. Many routines use On Error handlers that call gnErrWhere, which shows a
' box and then lets the routine return a fallback value. CultureInfoON and CultureInfoOFF share
' gOldCulture and must be called in that order. CheckForNewVersion relies on
' GetLatestVersionNumber, and both build their URLs from gsgQUALALIA_WWWDOMAIN.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Net
Imports System.IO
Imports System.Math

Module Common

#Region " VERSIONING "

    ''' <summary>
    ''' Version text placed at the start of every message box that gnErrWhere shows.
    ''' </summary>
    Public gsgVersion As String

#End Region

#Region " CONSTANTS "

    Public Const QUALALIA_REG_KEY = "Software\QUALALIA"
    ''' <summary>
    ''' Registry subkey path nested under the one above.
    ''' </summary>
    Public Const PPRO_REG_KEY = "Software\QUALALIA\PressureAgent"

    'app titles 
    Public Const DEVELOPERS As String = "Alex Sample, Jordan Example, Casey Placeholder, Robin Demo, Taylor Test."
    Public Const TDS_COPYRIGHT As String = "© 2008 Harbor Fleet Systems Pty Ltd.  All rights reserved."
    Public Const OUR_NAME_LONG As String = "Harbor Fleet Systems Pty Ltd"
    Public Const OUR_NAME_SHORT As String = "HFS"
    Public Const QUALALIA_WWW As String = "www.harborfleet.example"
    Public Const QUALALIA_EMAIL As String = "info@harborfleet.example"

    Public Const APP_TITLE As String = "HarborFleet PressureAgent"

#End Region

#Region "ENUMS"

#End Region

#Region " GLOBALS "

    ''' <summary>
    ''' State shared by CultureInfoON and CultureInfoOFF: the culture saved before switching, and
    ''' the culture switched to.
    ''' </summary>
    Public gNewCulture, gOldCulture As Globalization.CultureInfo

#End Region

#Region "FUNCTIONS"

    ''' <summary>
    ''' Blocks the calling thread, so calling it on the UI thread freezes every form for the whole
    ''' wait.
    ''' </summary>
    Public Sub Sleep(ByVal dwMilliseconds As Integer)
        System.Threading.Thread.Sleep(dwMilliseconds)
    End Sub
    ''' <summary>
    ''' Milliseconds since system start as a signed 32-bit value, which wraps to negative after
    ''' about 24.9 days of uptime, so compare differences rather than absolute values.
    ''' </summary>
    Public Function GetTickCount() As Integer
        Return Environment.TickCount
    End Function

    'REGIONAL SETTINGS
    Public Const LOCALE_SSHORTDATE = &H1F
    ''' <summary>
    ''' Pseudo-locale IDs that GetLocaleInfo accepts in place of a real LCID.
    ''' </summary>
    Public Const LOCALE_SYSTEM_DEFAULT = &H800
    Public Const LOCALE_USER_DEFAULT = &H400
    Public Const LOCALE_SDATE = &H1D    'Date separator (!compatibility (obsolete) Unicode)
    Public Const LOCALE_ICURRDIGITS = &H19    ' # local monetary fractional digits (Number)
    Public Const LOCALE_ICURRENCY = &H1B    ' positive currency mode (Number)
    Public Const LOCALE_SCURRENCY = &H14    ' local monetary symbol (Unicode)
    Public Const LOCALE_SDECIMAL = &HE   ' decimal separator (Unicode)
    Public Const LOCALE_SINTLSYMBOL = &H15    ' international monetary symbol (Unicode, as per ISO 4217)
    Public Const LOCALE_SMONDECIMALSEP = &H16    ' monetary decimal separator (Unicode)
    Public Const LOCALE_SMONGROUPING = &H18    ' monetary grouping (Unicode)
    Public Const LOCALE_SMONTHOUSANDSEP = &H17    ' monetary thousand separator (Unicode)
    Public Const LOCALE_SGROUPING = &H10    ' digit grouping (!compatibility (obsolete) Unicode)
    Public Const LOCALE_STHOUSAND = &HF   ' thousand separator (!compatibility (obsolete) Unicode)

    Public gsgLOCALE_SMONDECIMALSEP, gsgLOCALE_SMONTHOUSANDSEP, gsgLOCALE_SDECIMAL, gsgLOCALE_STHOUSAND, gsgLOCALE_SCURRENCY As String

    ''' <summary>
    ''' ANSI entry point; with cchData = 0 it returns the buffer size needed, and otherwise it fills
    ''' lpLCData and returns the count written, both counting the terminating null.
    ''' </summary>
    Declare Function GetLocaleInfo Lib "kernel32" Alias "GetLocaleInfoA" _
        (ByVal Locale As Integer, ByVal LCType As Integer, _
        ByVal lpLCData As String, ByVal cchData As Integer) As Integer

    ''' <summary>
    ''' Case-sensitive replace of every match. Example: "a.b.c" with "." to "-" finds position 2 and
    ''' gives "a-b.c", then searches again from 2 + 1 = 3, finds 4 and gives "a-b-c". An empty
    ''' SearchString returns "" rather than the input.
    ''' </summary>
    Public Function gnReplaceString(ByRef InputString As String, ByRef SearchString As String, ByRef NewString As String) As String
        Dim Str As String = ""
        Dim StringStart As Integer

        If Len(SearchString) > 0 Then
            Str = InputString

            StringStart = InStr(1, Str, SearchString, vbBinaryCompare)

            Do While StringStart

                Str = Left(Str, StringStart - 1) & NewString & Right(Str, Len(Str) - Len(SearchString) - StringStart + 1)
                ' Search resumes after the inserted text, so a NewString that itself contains
                ' SearchString is not matched again and cannot loop forever.
                StringStart = InStr(StringStart + Len(NewString), Str, SearchString, vbBinaryCompare)
            Loop

        End If

        Return Str
    End Function

    ''' <summary>
    ''' Keeps the text before the first null, so "abc" followed by nulls gives "abc"; a string with
    ''' no null at all gives "".
    ''' </summary>
    Public Function LPSTRToVBString(ByVal s As String) As String
        Dim nPos As Integer
        nPos = InStr(s, vbNullChar)
        If nPos > 0 Then
            LPSTRToVBString = Left$(s, nPos - 1)
        Else
            LPSTRToVBString = ""
        End If
    End Function

    ''' <summary>
    ''' Late-bound add on Object, so any type that supports + with an Integer works. The ByRef
    ''' argument updates the caller's variable as well as being returned; if the add fails, the box
    ''' is shown and the value is returned unchanged.
    ''' </summary>
    Public Function IncDecCounter(ByRef i_vCounter As Object, Optional ByRef i_lAmount As Integer = 1) As Object

        On Error GoTo IncDecCounter_error

        i_vCounter = i_vCounter + i_lAmount

        Return i_vCounter

IncDecCounter_error:
        gnErrWhere("IncDecCounter()")

        Return i_vCounter
        Resume

        Exit Function
    End Function

    ''' <summary>
    ''' With no exception, reads the VB Err object (number, description, and Erl only when
    ''' non-zero); otherwise shows the exception's message. The time uses the full date/time pattern
    ''' of the current culture.
    ''' </summary>
    Public Sub gnErrWhere(ByRef i_sgWhere As String, Optional ByVal i_ex As Exception = Nothing, Optional ByVal i_sgDebugCode As String = "")

        If i_ex Is Nothing Then     'ole error
            MsgBox(gsgVersion & " - " & Now().ToString("F") & vbNewLine & vbNewLine & _
            "Error occurred in " & i_sgWhere & vbNewLine & vbNewLine & IIf(Err.Erl <> 0, "Line: " & Trim(Err.Erl), "") & "" & vbNewLine & "Error: " & Trim(Err.Number) & ". " & Err.Description & _
            IIf(i_sgDebugCode <> "", vbNewLine & "Debug Code: " & i_sgDebugCode, ""), _
            MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "A Error Occurred")
        Else    'handled system exception
            MsgBox(gsgVersion & " - " & Now().ToString("F") & vbNewLine & vbNewLine & _
            "Error occurred in " & i_sgWhere & vbNewLine & vbNewLine & "Error: " & i_ex.Message & _
            IIf(i_sgDebugCode <> "", vbNewLine & "Debug Code: " & i_sgDebugCode, ""), _
            MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "A Error Occurred")
        End If

    End Sub

    ''' <summary>
    ''' Pair with HgOFF, which puts the cursor back to the default.
    ''' </summary>
    Public Sub HgON(ByVal frm As System.Windows.Forms.Form)
        frm.Cursor = System.Windows.Forms.Cursors.WaitCursor
    End Sub

    Public Sub HgOFF(ByVal frm As System.Windows.Forms.Form)
        frm.Cursor = System.Windows.Forms.Cursors.Default
    End Sub

    ''' <summary>
    ''' ASCII encoding, so each non-ASCII character becomes a '?' byte.
    ''' </summary>
    Function StrToByteArray(ByVal str As String) As Byte()
        Dim encoding As New System.Text.ASCIIEncoding()
        Return encoding.GetBytes(str)
    End Function

#Region " UNIT CONVERTERS "

    ''' <summary>
    ''' 0.0689475729 bar per psi; 30 psi gives 2.0684..., rounded to 2.07. Non-numeric input is
    ''' returned as given, and a failure returns -1. Math.Round rounds midpoints to even.
    ''' </summary>
    Public Function PSItoBAR(ByVal i_oPSI As Object, Optional ByVal i_iNumDecimalPlaces As Integer = 2) As Object

        On Error GoTo PSItoBAR_error

        If IsNumeric(i_oPSI) Then
            Return Math.Round(0.0689475729 * i_oPSI, i_iNumDecimalPlaces)
        Else
            Return i_oPSI
        End If

PSItoBAR_error:
        gnErrWhere("PSItoBAR()")

        Return (-1)
        Resume

        Exit Function
    End Function

    ''' <summary>
    ''' 100 gives 100 * 9 / 5 + 32 = 212; non-numeric input is returned unchanged and an error
    ''' returns -1.
    ''' </summary>
    Public Function DegreesCtoF(ByVal i_oTemp As Object, Optional ByVal i_iNumDecimalPlaces As Integer = 2) As Object

        On Error GoTo DegreesCtoF_error

        If IsNumeric(i_oTemp) Then
            Return Math.Round((i_oTemp * 9 / 5) + 32, i_iNumDecimalPlaces)
        Else
            Return i_oTemp
        End If

DegreesCtoF_error:
        gnErrWhere("DegreesCtoF()")

        Return (-1)
        Resume

        Exit Function
    End Function
    Public Function DegreesFtoC(ByVal i_oTemp As Object, Optional ByVal i_iNumDecimalPlaces As Integer = 2) As Object

        On Error GoTo DegreesFtoC_error

        If IsNumeric(i_oTemp) Then
            ' 98.6 gives (66.6 * 5) / 9 = 37.
            Return Math.Round(((i_oTemp - 32) * 5) / 9, i_iNumDecimalPlaces)
        Else
            Return i_oTemp
        End If
DegreesFtoC_error:
        gnErrWhere("DegreesFtoC()")

        Return (-1)
        Resume

        Exit Function
    End Function

#End Region

#Region " CULTURE INFO "

    ''' <summary>
    ''' Builds a culture from the LCID of the Excel UI language and sets it on the calling thread
    ''' only. Each call overwrites gOldCulture, so two calls in a row make CultureInfoOFF restore
    ''' the culture set by the first one, not the original.
    ''' </summary>
    Public Sub CultureInfoON(i_oExcelApp As Excel.Application)

        On Error GoTo CultureInfoON_error

        gOldCulture = System.Threading.Thread.CurrentThread.CurrentCulture
        gNewCulture = New System.Globalization.CultureInfo(i_oExcelApp.LanguageSettings.LanguageID(Office.MsoAppLanguageID.msoLanguageIDUI))
        System.Threading.Thread.CurrentThread.CurrentCulture = gNewCulture

        Exit Sub

CultureInfoON_error:
        gnErrWhere("CultureInfoON()")

        Exit Sub
        Resume
    End Sub

    Public Sub CultureInfoOFF()

        On Error GoTo CultureInfoOFF_error

        ' Without a prior CultureInfoON there is nothing saved, and the thread culture is left
        ' alone.
        If gOldCulture IsNot Nothing Then
            System.Threading.Thread.CurrentThread.CurrentCulture = gOldCulture
        End If
        Exit Sub

CultureInfoOFF_error:
        gnErrWhere("CultureInfoOFF()")

        Exit Sub
        Resume
    End Sub

    ''' <summary>
    ''' Calls GetLocaleInfo twice: first with length 0 to learn the size, then with a buffer of that
    ''' many spaces. LCID 0 selects the system default language ID, and any error shows a box under
    ''' "GetLocaleInfo()" and returns "".
    ''' </summary>
    Public Function LocaleShortDate(Optional ByVal LCID As Long = 0) As String

        On Error GoTo GetLocaleInfo_Error

        Dim sDateFormat As String = Nothing
        Dim lLen As Long

        If LCID = 0 Then
            LCID = GetSystemDefaultLangID()
        End If

        lLen = GetLocaleInfo(LCID, LOCALE_SSHORTDATE, sDateFormat, 0&)
        sDateFormat = Space$(lLen)

        lLen = GetLocaleInfo(LCID, LOCALE_SSHORTDATE, sDateFormat, Len(sDateFormat))
        ' A zero return means the call failed, and an empty string is returned. The length counts
        ' the terminating null, which is left off.
        If lLen Then
            LocaleShortDate = Left$(sDateFormat, lLen - 1)
        Else
            LocaleShortDate = ""
        End If

        Exit Function

GetLocaleInfo_Error:
        gnErrWhere("GetLocaleInfo()")
        LocaleShortDate = ""
        Exit Function
        Resume

    End Function

    ''' <summary>
    ''' Its language ID doubles as a locale ID for GetLocaleInfo.
    ''' </summary>
    Private Declare Function GetSystemDefaultLangID Lib "kernel32" () As Integer

#End Region

#Region " WEB/NET CONNECTIONS "

    ''' <summary>
    ''' Compares Major, Minor and Build with the first three dot-separated parts of the server
    ''' reply, from left to right: the first lower part prompts, the first higher part stops
    ''' silently, and equal parts move on; Revision is never compared. Example: 1.4.2 against
    ''' "1.5.0" is equal in part 0 and 4 &lt; 5 in part 1, so it prompts. A reply with fewer than
    ''' three parts raises an error that goes to the handler.
    ''' </summary>
    Public Sub CheckForNewVersion()

        On Error GoTo CheckForNewVersion_error

        Dim nCounter As Integer = 0
        Dim sgNewVer As String = ""
        Dim arrNewVer() As String
        Dim arrCurrVer() As Object = {My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build, My.Application.Info.Version.Revision}
        Dim vResp As Microsoft.VisualBasic.MsgBoxResult
        ' A failed lookup skips the check with no message.
        If GetLatestVersionNumber(sgNewVer) = True Then
            arrNewVer = Split(sgNewVer, ".")
            For nCounter = 0 To 2
                Select Case CInt(arrCurrVer(nCounter))
                    Case Is < CInt(arrNewVer(nCounter))
                        ' DefaultButton2 makes Cancel the default button, so pressing Enter does
                        ' not open the browser.
                        vResp = MsgBox("There is a newer version of " & My.Application.Info.Title & " available for download." & vbNewLine & vbNewLine & _
                               vbTab & "Your Version: " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & "." & My.Application.Info.Version.Revision & vbNewLine & _
                               vbTab & "Latest Version: " & sgNewVer & vbNewLine & vbNewLine & _
                               "Please click OK to visit our website to download the latest version.", MsgBoxStyle.OkCancel + MsgBoxStyle.DefaultButton2, "Get Latest Version")
                        If vResp = MsgBoxResult.Ok Then
                            ' Opens the URL with the system's default handler for http.
                            System.Diagnostics.Process.Start("http://" & gsgQUALALIA_WWWDOMAIN & "/harborfleet_pressureagent_download.html")
                        End If
                        Exit For
                    Case Is > CInt(arrNewVer(nCounter))
                        Exit Sub
                End Select
            Next
        End If

        Exit Sub

CheckForNewVersion_error:
        gnErrWhere("CheckForNewVersion()")

        Exit Sub
        Resume

    End Sub

    ''' <summary>
    ''' HTTP GET with 2-second limits on both the response and the read; the whole body is taken as
    ''' the version text. Returns True only for a non-empty body, and on any error returns False
    ''' with a message in the ByRef argument.
    ''' </summary>
    Public Function GetLatestVersionNumber(ByRef o_sgVerOrMsg As String) As Boolean

        On Error GoTo GetLatestVersionNumber_Error

        Dim oUrl As New System.Uri("http://" & gsgQUALALIA_WWWDOMAIN & "/support/getCurrentVersion.php?sn=PRESSUREAGENT")
        Dim oRequest As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create(oUrl)
        oRequest.Timeout = 2000
        oRequest.ReadWriteTimeout = 2000
        oRequest.Method = System.Net.WebRequestMethods.Http.Get
        ' The flags record which objects were opened, so the error handler closes only those.
        Dim bResponseOpen As Boolean = False
        Dim bStreamOpen As Boolean = False
        Dim bReaderOpen As Boolean = False
        Dim oResponse As System.Net.WebResponse = oRequest.GetResponse()
        bResponseOpen = True
        Dim rsStream As System.IO.Stream = oResponse.GetResponseStream
        bStreamOpen = True
        Dim srOut As System.IO.StreamReader = New System.IO.StreamReader(rsStream)
        bReaderOpen = True
        o_sgVerOrMsg = srOut.ReadToEnd

        If o_sgVerOrMsg.Length = 0 Then
            GetLatestVersionNumber = False
        Else
            GetLatestVersionNumber = True
        End If

        If bResponseOpen Then oResponse.Close()
        If bStreamOpen Then rsStream.Close()
        If bReaderOpen Then srOut.Close()
        Exit Function

GetLatestVersionNumber_Error:
        GetLatestVersionNumber = False
        o_sgVerOrMsg = "Errors occurred"
        If bResponseOpen Then oResponse.Close()
        If bStreamOpen Then rsStream.Close()
        If bReaderOpen Then srOut.Close()
        Exit Function
        Resume
    End Function

    ''' <summary>
    ''' Host used for both the version query and the download page; it is a public field, so callers
    ''' can point it elsewhere at run time.
    ''' </summary>
    Public gsgQUALALIA_WWWDOMAIN As String = "www.harborfleet.example"

    ''' <summary>
    ''' Posts a multipart/form-data body made of one part per entry in nvc, then the file part, then
    ''' the closing boundary. Errors from GetResponse return False, while errors before that point,
    ''' such as opening the request stream or the file, pass to the caller.
    ''' </summary>
    Public Function HttpUploadFile(ByVal url As String, ByVal file As String, ByVal paramName As String, ByVal contentType As String, ByVal nvc As System.Collections.Specialized.NameValueCollection, Optional ByVal i_iTimeoutSeconds As Integer = 30) As Boolean
        ' The tick count in hex makes the boundary unlikely to appear inside the field values or
        ' the file bytes.
        Dim boundary As String = "---------------------------" & DateTime.Now.Ticks.ToString("x")
        ' The leading CRLF ends the previous part's content before each boundary line.
        Dim boundaryBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(ControlChars.CrLf & "--" & boundary & ControlChars.CrLf)

        ' send.net HttpWebRequest
        Dim wr As HttpWebRequest = TryCast(WebRequest.Create(url), HttpWebRequest)
        wr.ContentType = "multipart/form-data; boundary=" & boundary
        wr.Method = "POST"
        wr.KeepAlive = True
        ' Sends the current Windows user's credentials if the server asks for them.
        wr.Credentials = System.Net.CredentialCache.DefaultCredentials
        ' Seconds to milliseconds: the default of 30 gives 30000.
        wr.Timeout = i_iTimeoutSeconds * 1000
        wr.ReadWriteTimeout = i_iTimeoutSeconds * 1000

        Dim rs As Stream = wr.GetRequestStream()

        Dim formdataTemplate As String = "Content-Disposition: form-data; name=""{0}""" & ControlChars.CrLf & ControlChars.CrLf & "{1}"
        For Each key As String In nvc.Keys
            rs.Write(boundaryBytes, 0, boundaryBytes.Length)
            Dim formitem As String = String.Format(formdataTemplate, key, nvc(key))
            Dim formitembytes As Byte() = System.Text.Encoding.UTF8.GetBytes(formitem)
            rs.Write(formitembytes, 0, formitembytes.Length)
        Next key
        ' With an empty nvc this is the only boundary before the file part.
        rs.Write(boundaryBytes, 0, boundaryBytes.Length)

        Dim headerTemplate As String = _
           "Content-Disposition: form-data; name=""{0}""; filename=""{1}""" & ControlChars.CrLf & "Content-Type: {2}" & ControlChars.CrLf & ControlChars.CrLf
        ' The filename header carries the file argument exactly as passed, including any directory
        ' path.
        Dim header As String = String.Format(headerTemplate, paramName, file, contentType)
        Dim headerbytes As Byte() = System.Text.Encoding.UTF8.GetBytes(header)
        rs.Write(headerbytes, 0, headerbytes.Length)

        Using fileStream As New FileStream(file, FileMode.Open, FileAccess.Read)
            ' Streams the file in 4 KB chunks instead of loading it whole.
            Dim buffer As Byte() = New Byte(4095) {}
            Dim bytesRead As Integer = 0
            Do While (InlineAssignHelper(bytesRead, fileStream.Read(buffer, 0, buffer.Length))) <> 0
                rs.Write(buffer, 0, bytesRead)
            Loop
        End Using

        ' The boundary followed by "--" marks the end of the multipart body, which the server
        ' needs in order to finish parsing.
        Dim trailer As Byte() = System.Text.Encoding.ASCII.GetBytes(ControlChars.CrLf & "--" & boundary & "--" & ControlChars.CrLf)
        rs.Write(trailer, 0, trailer.Length)
        rs.Close()

        Dim wresp As WebResponse = Nothing
        Try
            wresp = wr.GetResponse()
            Dim stream2 As Stream = wresp.GetResponseStream()
            Dim reader2 As New StreamReader(stream2)
            ' Closed, or the connection stays taken and from the third post on GetRequestStream times out.
            wresp.Close()

            Return True
        Catch ex As Exception
            If wresp IsNot Nothing Then
                wresp.Close()
                wresp = Nothing
            End If
            Return False
        Finally
            wr = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lets the read loop assign and test in one expression; the loop ends when Read returns 0 at
    ''' end of file.
    ''' </summary>
    Private Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function

#End Region

#End Region


End Module
