''' <summary>
''' XML imports (../shared/FORMATS.md) through the Import button, the layouts screen and its Import or Cancel,
''' on files made here; each report is read from the workbook text file the Excel stand-in writes.
''' </summary>
Public Class XmlImportTests
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own input file, which Dispose deletes.
    ''' </summary>
    Private ReadOnly fsgFile As String = Path.Combine(Path.GetTempPath(), "XmlTests" & Guid.NewGuid().ToString("N") & ".xml")
    ''' <summary>
    ''' Three snapshot times: D2 comes one hour after D1, and D3 falls on the next morning.
    ''' </summary>
    Private Const D1 As String = "2/25/2016 2:37:29 PM", D2 As String = "2/25/2016 3:37:29 PM", D3 As String = "2/26/2016 8:00:00 AM"

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(fsgFile)
        ' The program also writes this log during an import, so it is removed here.
        File.Delete(Application.StartupPath & "\dl.log")
    End Sub

    ''' <summary>
    ''' n is both the unit position and the suffix of the serial "10042-n"; n = 1 gets the id TRUCK
    ''' 12 and any other n gets TRAILER 7.
    ''' </summary>
    Private Shared Function U(ByVal t As String, ByVal n As Integer, ByVal sgLayout As String) As String
        Return $"<event type=""unit"" tstamp=""{t}"" usn=""10042-{n}"" upos=""{n}"" uid=""{If(n = 1, "TRUCK 12", "TRAILER 7")}"" layout=""{sgLayout}""/>"
    End Function

    Private Shared Function S(ByVal t As String, ByVal n As Integer, ByVal iTyre As Integer, ByVal iPres As Integer, ByVal iTemp As Integer, Optional ByVal sgAge As String = "age=""5""") As String
        ' The sensor id is built from the unit and the tyre, so n = 1 with tyre 3 gives 01000003,
        ' and rf is the tyre plus 4; passing "" for sgAge drops the age attribute.
        Return $"<event type=""sens"" tstamp=""{t}"" usn=""10042-{n}"" tpos=""{iTyre}"" sid=""0{n}00000{iTyre}"" pres=""{iPres}"" ref=""100"" temp=""{iTemp}"" {sgAge} rf=""{iTyre + 4}"" fault=""0""/>"
    End Function

    Private Shared Function A(ByVal t As String, ByVal n As Integer, ByVal iTyre As Integer, ByVal iPres As Integer, ByVal sgMsg As String) As String
        Return $"<event type=""alert"" tstamp=""{t}"" usn=""10042-{n}"" tpos=""{iTyre}"" pres=""{iPres}"" ref=""100"" msg=""{sgMsg}""/>"
    End Function

    ' TRUCK 12 (unit 1) runs 2 x 4 for two snapshots, then 2 x 2 (its tyre 4 then without data); TRAILER 7 (unit 2) runs 4 throughout.
    Private Shared ReadOnly TWO_UNITS As String = "<log dsn=""10042"">" &
        U(D1, 1, "24000000") & U(D1, 2, "40000000") & S(D1, 1, 1, 98, 23) & S(D1, 1, 6, 101, 24) & S(D1, 2, 4, 90, 22) & A(D1, 1, 3, 70, "Slow Leak") &
        U(D2, 1, "24600000") & U(D2, 2, "40000000") & S(D2, 1, 2, 99, 128) & S(D2, 1, 2, 97, 105) & A(D2, 2, 1, 120, "High Pressure") &
        U(D3, 1, "22000000") & U(D3, 2, "40000000") & S(D3, 1, 3, 88, 21) & S(D3, 1, 4, 250, 21) & A(D3, 1, 4, 60, "Very Low Pressure") & S(D3, 2, 2, 91, 20) & "</log>"

    ' Imports i_sgXml through the Import button; on the layouts screen, sets the units' choices (Nothing keeps the
    ' one shown) and clicks Import, or Cancel when none is given. Returns the workbook text files written.
    Private Function Import(ByVal i_sgXml As String, ByVal i_Check As Action(Of CyveVik.frmMain), ByVal ParamArray i_arrChoices() As String) As List(Of String)
        ' The workbook paths are taken from console output, so Console.Out is swapped here and put
        ' back in Finally even when an assertion fails.
        Dim swOut As New StringWriter, twOld As TextWriter = Console.Out
        File.WriteAllText(fsgFile, i_sgXml)
        ' This queued path answers the file dialog that the Import button opens.
        UI.Answers.Enqueue(fsgFile)
        Console.SetOut(swOut)
        Try
            UI.WithForm(Sub(f)
                            ' Fixed units make the expected figures in the books hold whatever
                            ' settings were saved before.
                            f.cboPressureUnit.Text = "PSI"
                            f.cboTempUnit.Text = "C"
                            UI.CallPrivate(f, "picImport_Click", f.picImport, EventArgs.Empty)
                            ' With no choices given, the import is cancelled before i_Check runs,
                            ' so the check sees the state after Cancel.
                            If f.pnlXML_Layouts.Visible AndAlso i_arrChoices.Length = 0 Then f.btnXML_CancelImport.PerformClick()
                            i_Check?.Invoke(f)
                            If f.pnlXML_Layouts.Visible Then
                                For i As Integer = 0 To i_arrChoices.Length - 1
                                    ' Cell 2 is the layout combo; a Nothing choice keeps the
                                    ' layout already shown.
                                    If i_arrChoices(i) IsNot Nothing Then f.grdVehLayouts.Rows(i).Cells(2).Value = i_arrChoices(i)
                                Next
                                ' Import is clicked only while the layouts screen is still
                                ' visible; a file rejected earlier never shows it.
                                f.btnXML_ApplyLayout.PerformClick()
                            End If
                        End Sub)
        Finally
            Console.SetOut(twOld)
        End Try
        ' Splitting on both CR and LF with empty entries removed works for any line ending; only
        ' lines ending in ".txt" are taken as book paths.
        Return swOut.ToString().Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries).Where(Function(sg) sg.EndsWith(".txt")).ToList()
    End Function

    Private Shared Function Book(ByVal i_sgPath As String, ByVal ParamArray i_arrLines() As String) As List(Of String)
        Dim lst = File.ReadAllLines(i_sgPath).ToList()
        For Each sg As String In i_arrLines
            ' Contains on a list checks whole lines, so each expected line must match exactly,
            ' spaces included.
            Assert.Contains(sg, lst)
        Next
        Return lst
    End Function

    <Fact>
    Public Sub LayoutsScreenListsEachUnitsLayoutsAndImportWritesOneWorkbookAChosenLayout()
        Dim lstBooks = Import(TWO_UNITS, Sub(f)
                                             Dim r0 = f.grdVehLayouts.Rows(0), r1 = f.grdVehLayouts.Rows(1)
                                             ' One row per unit, in unit order.
                                             Assert.Equal(2, f.grdVehLayouts.Rows.Count)
                                             Assert.Equal({"1, 10042-1", "TRUCK 12", "2 x 4 (found 2 times)", "1", "10042-1", "TRUCK 12"}, r0.Cells.Cast(Of DataGridViewCell).Select(Function(c) CStr(c.Value)))
                                             ' Each layout is listed with the number of snapshots
                                             ' that used it (two for 2 x 4, one for 2 x 2), and
                                             ' "Do Not Import" comes last.
                                             Assert.Equal({"2 x 4 (found 2 times)", "2 x 2 (found 1 times)", "Do Not Import"}, CType(r0.Cells(2), DataGridViewComboBoxCell).Items.Cast(Of String))
                                             Assert.Equal({"4 (found 3 times)", "Do Not Import"}, CType(r1.Cells(2), DataGridViewComboBoxCell).Items.Cast(Of String))
                                             Assert.Equal({"2, 10042-2", "TRAILER 7", "4 (found 3 times)"}, r1.Cells.Cast(Of DataGridViewCell).Take(3).Select(Function(c) CStr(c.Value)))
                                         End Sub, "2 x 2 (found 1 times)", Nothing)
        ' Only one box appears for the whole import, even though two books are written.
        Assert.EndsWith(": Import Complete.", Assert.Single(UI.Messages))
        ' The books come back in unit order, TRUCK 12 first, as the reads below expect.
        Assert.Equal(2, lstBooks.Count)

        ' TRUCK 12 as 2 x 2: four positions, only the last snapshot's readings and warning, the no-data mark shown as such in PSI too
        Dim lst = Book(lstBooks(0), "A2 = Pressure Data Extract - Vehicle 'TRUCK 12', Monitor ID '10042'", "D6 = TRUCK 12 (10042-1) - 2 x 2",
                       "D4 = 02/26/2016 08:00   to   02/26/2016 08:00", "B35 = 88", "D35 = 1", "F36 = 1", "B36 = ", "D36 = No Data", "A43 = 4", "C43 = Very Low Pressure", "D43 = 60", "B10 =  88", "D6 = 01000003")
        ' One sheet per position after Summary, so the 2 x 2 layout gives four position sheets.
        Assert.Equal({"Summary", "Pos 1", "Pos 2", "Pos 3", "Pos 4"}, lst.Where(Function(sg) sg.StartsWith("Sheet: ")).Select(Function(sg) sg.Substring(7)))
        ' Readings and warnings from the two 2 x 4 snapshots must be left out, and no A44 line
        ' means there is just one warning row.
        Assert.DoesNotContain(lst, Function(sg) sg.Contains("Slow Leak") OrElse sg.Contains("B10 =  98") OrElse sg.Contains("High Pressure") OrElse sg.Contains("A44 = "))

        ' TRAILER 7 as 4: its readings and warning from all three snapshots, none of TRUCK 12's
        lst = Book(lstBooks(1), "D6 = TRAILER 7 (10042-2) - 4", "D4 = 02/25/2016 14:37   to   02/26/2016 08:00",
                   "F33 = 1", "B34 = 91", "H34 = 6 [0.0]", "B36 = 90", "A43 = 1", "C43 = High Pressure", "E43 = 100")
        ' Nothing of TRUCK 12 may leak into the trailer's book.
        Assert.DoesNotContain(lst, Function(sg) sg.Contains("TRUCK") OrElse sg.Contains("Leak") OrElse sg.Contains("Very Low") OrElse sg.Contains("A44 = "))
    End Sub

    <Fact>
    Public Sub DoNotImportLeavesAUnitOutAndCancelReturnsToSettings()
        ' Nothing keeps TRUCK 12 on its shown 2 x 4, and TRAILER 7 is left out, so only one book
        ' is expected.
        Dim lstBooks = Import(TWO_UNITS, Nothing, Nothing, "Do Not Import")
        Assert.EndsWith(": Import Complete.", Assert.Single(UI.Messages))
        ' TRUCK 12 as 2 x 4 (its 24600000 snapshot too): six positions; the reading without temperature is left out
        Dim lst = Book(Assert.Single(lstBooks), "D6 = TRUCK 12 (10042-1) - 2 x 4", "B33 = 98", "B34 = 97", "D34 = 1", "G34 = 1", "H34 = 6 [0.0]", "F35 = 1",
                       "B38 = 101", "A45 = 3", "C45 = Slow Leak", "D45 = 70")
        ' Summary plus the six position sheets.
        Assert.Equal(7, lst.Where(Function(sg) sg.StartsWith("Sheet: ")).Count)
        ' An exact match is used because 88 is a reading from the D3 snapshot, whose layout was
        ' not chosen.
        Assert.DoesNotContain(lst, Function(sg) sg.Contains("TRAILER") OrElse sg = "B10 =  88" OrElse sg.Contains("Very Low") OrElse sg.Contains("A46 = "))

        ' With no choices, this second import is cancelled on the layouts screen.
        lstBooks = Import(TWO_UNITS, Sub(f)
                                         Assert.True(f.pnlSettings.Visible)
                                         Assert.False(f.pnlXML_Layouts.Visible)
                                         ' Cancel must also empty the layouts list kept on the
                                         ' form.
                                         Assert.Empty(UI.Field(f, "flstLayouts"))
                                         UI.CallPrivate(f, "picDownloadTab_Click", f.picDownloadTab, EventArgs.Empty)
                                         ' After the switch to the download tab, neither the
                                         ' progress bar nor the Escape hint may show, so Cancel
                                         ' left no busy display behind.
                                         Assert.False(f.ProgressBar1.Visible OrElse f.lblEscape.Visible)
                                     End Sub)
        ' A cancelled import writes no book and shows no box.
        Assert.Empty(lstBooks)
        Assert.Empty(UI.Messages)
    End Sub

    <Theory>
    <InlineData("<data><event type=""unit""/></data>", "Data file does not appear to be a valid ZenteNor XML file. Unable to continue.")>
    <InlineData("<log dsn=""10042""/>", "Data file does not contain any readings. Unable to continue.")>
    <InlineData("<log><event type=""unit"" usn=""10042-1"" upos=""1"" uid=""T"" tstamp=""25/2/2016 2:37:29 PM"" layout=""4""/></log>", "Data file contains a unit event that cannot be read. Unable to continue.")>
    <InlineData("", "Data file contains a sens event without a readable 'age'. Unable to continue.")>
    Public Sub AMalformedFileGivesItsMessageAndNoReport(ByVal i_sgXml As String, ByVal i_sgMessage As String)
        ' An empty row stands for a file built here: one unit and one reading whose age attribute
        ' is removed.
        If i_sgXml = "" Then i_sgXml = "<log>" & U(D1, 1, "40000000") & S(D1, 1, 1, 98, 23, "") & "</log>"
        ' Only a file with sens events reaches the layouts screen; there the single Nothing keeps
        ' the shown layout and Import is clicked, so the age error arises during the import
        ' itself.
        Dim lstBooks = Import(i_sgXml, Sub(f) Assert.Equal(i_sgXml.Contains("sens"), f.pnlXML_Layouts.Visible), New String() {Nothing})
        Assert.EndsWith(": " & i_sgMessage, Assert.Single(UI.Messages))
        ' Some text files may still be written, but none may contain a Summary sheet.
        Assert.True(lstBooks.All(Function(sg) Not File.ReadAllText(sg).Contains("Sheet: Summary")))
    End Sub

End Class
