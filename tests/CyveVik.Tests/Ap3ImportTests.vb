Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' AP3 imports (../shared/FORMATS.md) through the Download/Import menu and the Import button, on files made
''' here; the report is read from the Excel stand-in's workbook text file.
''' </summary>
Public Class Ap3ImportTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own GUID-named temp folder, so runs never share trip.ap3 or the
    ''' .csv that the import writes beside it.
    ''' </summary>
    Private ReadOnly fsgFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "Ap3Tests" & Guid.NewGuid().ToString("N"))).FullName
    ''' <summary>
    ''' The tests derive the .csv path from this one with ChangeExtension, so the .csv lands in the
    ''' same folder and Dispose removes it with the folder.
    ''' </summary>
    Private ReadOnly fsgFile As String = Path.Combine(fsgFolder, "trip.ap3")

    ' Positions 1, 2 and 9. Kind, YY MM DD hh mm ss, then a position: pressure, temperature, reference, fault, RF.
    Private Shared ReadOnly arrTrip() As Byte = {
        1, 26, 1, 15, 10, 0, 0, 100, 20, 100, 0, 255, 86, 21, 100, 0, 255, 250, 255, 100, 0, 255,
        2, 26, 1, 15, 10, 5, 0, 125, 101, 100, 3, 7, 74, 22, 100, 0, 8, 251, 255, 255, 0, 255, 0}

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The folder is deleted recursively, which also takes the imported file and its .csv.
        Directory.Delete(fsgFolder, True)
        ' Removing dl.log from the startup folder makes each test start without it.
        File.Delete(Application.StartupPath & "\dl.log")
    End Sub

    ' Monitor M1234, vehicle TRUCK 7, sensor n 0A00000n, interval 5 minutes; i_arrMask marks the positions in use.
    Private Sub MakeAp3(ByVal i_arrMask() As Byte, ByVal i_arrRecords() As Byte)
        ' A VB array bound is the last index, so this gives 1024 header bytes with the records
        ' starting at offset 1024.
        Dim arr(1023 + i_arrRecords.Length) As Byte
        Text.Encoding.ASCII.GetBytes("M1234").CopyTo(arr, 0)
        i_arrMask.CopyTo(arr, 5)
        ' The vehicle name is padded to 16 characters, filling offsets 10 to 25 just before the
        ' first position's bytes at 26.
        Text.Encoding.ASCII.GetBytes("TRUCK 7         ").CopyTo(arr, 10)
        ' For position i, byte 22+4i gets 0x0A and byte 25+4i gets i. For i = 1 that is bytes 26
        ' and 29, which the report shows as "D6 = 0A000001".
        For i As Integer = 1 To 34
            arr(22 + 4 * i) = &HA
            arr(25 + 4 * i) = i
        Next
        ' The first test's report shows this byte as "D7 = 5 minutes".
        arr(1022) = 5
        i_arrRecords.CopyTo(arr, 1024)
        File.WriteAllBytes(fsgFile, arr)
    End Sub

    ' Picks fsgFile through the Import button (or the menu) with these units.
    Private Sub Import(ByVal i_sgPressureUnit As String, ByVal i_sgTempUnit As String, Optional ByVal i_bMenu As Boolean = False)
        UI.Answers.Enqueue(fsgFile)
        UI.WithForm(Sub(f)
                        f.cboPressureUnit.Text = i_sgPressureUnit
                        f.cboTempUnit.Text = i_sgTempUnit
                        ' The high alarm is set to +24%. In the warnings test, with reference 100,
                        ' a pressure of 124 gives no warning while 125 gives High Pressure.
                        f.cboAlarmHigh1.Text = "+24%"
                        If i_bMenu Then
                            UI.CallPrivate(f, "mnuBrowseAP3File_Click", f.mnuBrowseAP3File, EventArgs.Empty)
                        Else
                            UI.CallPrivate(f, "picImport_Click", f.picImport, EventArgs.Empty)
                        End If
                    End Sub)
    End Sub

    ' The workbook text file's lines by sheet.
    Private Shared Function Book() As Dictionary(Of String, List(Of String))
        ' lst stays Nothing until the first "Sheet: " line, so any lines before it are dropped.
        Dim d As New Dictionary(Of String, List(Of String)), lst As List(Of String) = Nothing
        For Each sg As String In File.ReadAllLines(Excel.Application.LastReportPath)
            If sg.StartsWith("Sheet: ") Then
                lst = New List(Of String)
                ' Substring(7) strips "Sheet: ". A repeated sheet name would replace the earlier
                ' list.
                d(sg.Substring(7)) = lst
            ElseIf lst IsNot Nothing Then
                lst.Add(sg)
            End If
        Next
        Return d
    End Function

    ''' <summary>
    ''' Each expected line only has to occur somewhere in the sheet, in any order.
    ''' </summary>
    Private Shared Sub Has(ByVal i_lst As List(Of String), ByVal ParamArray i_arrLines() As String)
        For Each sg As String In i_arrLines
            Assert.Contains(sg, i_lst)
        Next
    End Sub

    <Fact>
    Public Sub MenuImportWritesTheReportWithCountsWarningsNoDataAndUnusedAndTheCsv()
        ' Mask bytes {3, 1} set bits 0 and 1 of the first byte and bit 0 of the second, matching
        ' the sheets Pos 1, Pos 2 and Pos 9 asserted below.
        MakeAp3({3, 1}, arrTrip)
        ' Started is read first so the assertion checks for exactly one more start.
        Dim iStarted As Integer = Excel.Application.Started
        Import("PSI", "C", True)
        ' Assert.Single fails unless exactly one message was recorded, and EndsWith ignores
        ' whatever precedes the text.
        Assert.EndsWith(": Import Complete.", Assert.Single(UI.Messages))
        Assert.Equal(iStarted + 1, Excel.Application.Started)

        Dim d = Book()
        ' Assert.Equal compares the keys as a sequence, so this also checks the order: Summary
        ' first, then the positions in ascending order.
        Assert.Equal({"Summary", "Pos 1", "Pos 2", "Pos 9"}, d.Keys)
        ' Summary: parameters, the table a position, the warnings in file order, one series a position
        Has(d("Summary"), "A2 = Pressure Data Extract - Vehicle 'TRUCK 7', Monitor ID 'M1234'", "D5 = trip.ap3", "D6 = On", "D7 = 5 minutes",
            "B34 = 125", "C34 = 100", "D34 = 2", "E34 = 0", "F34 = 1", "G34 = 1", "H34 = 7 [0.0]", "I34 = High Pressure",
            "B35 = 74", "D35 = 2", "F35 = 2", "H35 = 8 [0.0]", "I35 = Low Pressure\nVery Low Pressure",
            "B36 = ", "C36 = 100", "D36 = 0", "E36 = 1", "F36 = 0",
            "A43 = 2", "C43 = Low Pressure", "D43 = 86", "E43 = 100", "A44 = 1", "C44 = High Pressure", "A45 = 2", "C45 = Very Low Pressure", "D45 = 74",
            "Series: Pos 1 = ='Pos 1'!$B$10:$B$11 | ='Pos 1'!$A$10:$A$11", "Series: Pos 9 = ='Pos 9'!$B$10:$B$11 | ='Pos 9'!$A$10:$A$11")
        Assert.Equal(3, d("Summary").Where(Function(sg) sg.StartsWith("Series: ")).Count())
        ' Three warnings fill rows 43 to 45, so nothing may appear in row 46.
        Assert.DoesNotContain(d("Summary"), Function(sg) sg.StartsWith("A46 = "))
        Has(d("Pos 1"), "D6 = 0A000001", "B9 = Pressure (PSI)", "C9 = Temperature (C)", "A10 = 1/15/2026 10:00:00 AM [mm/dd/yyyy hh:mm]",
            "B10 = 100", "C10 = 20", "D10 = ", "E10 = 100", "F10 = ", "B11 = 125", "C11 = 101", "D11 = 3", "F11 = 7")
        ' The csv shows raw pressure 250 and 251 for position 9. The report leaves those cells
        ' blank and marks them "No Data" and "Unused".
        Has(d("Pos 9"), "B10 = ", "C10 = ", "D10 = No Data", "E10 = 100", "B11 = ", "D11 = Unused", "E11 = ")
        ' Only two records exist, so the data stops at row 11.
        Assert.DoesNotContain(d("Pos 9"), Function(sg) sg.StartsWith("A12 = "))

        ' The csv has one line per position per record, keeping the raw bytes, such as 250, 251
        ' and blank temperatures.
        Assert.Equal({"M1234,01/15/26,10:00:00,0A000001, 1,100,  20,100,  0,  ",
                      "M1234,01/15/26,10:00:00,0A000002, 2, 86,  21,100,  0,  ",
                      "M1234,01/15/26,10:00:00,0A000009, 9,250,    ,100,  0,  ",
                      "M1234,01/15/26,10:05:00,0A000001, 1,125, 101,100,  3, 7",
                      "M1234,01/15/26,10:05:00,0A000002, 2, 74,  22,100,  0, 8",
                      "M1234,01/15/26,10:05:00,0A000009, 9,251,    ,   ,  0,  "}, File.ReadAllLines(Path.ChangeExtension(fsgFile, ".csv")))
    End Sub

    ''' <summary>
    ''' Worked conversions: 125 PSI is about 8.62 bar and 100 PSI about 6.89. Raw 101 read as C is
    ''' 213.8 F, shown as 214, and read as F is 38.3 C, shown as 38. ParamArray takes the remaining
    ''' InlineData strings.
    ''' </summary>
    <Theory>
    <InlineData("BAR", "Convert C to F", "B11 = 8.62", "C11 = 214", "E11 = 6.89", "C9 = Temperature (F)")>
    <InlineData("PSI", "Convert F to C", "B11 = 125", "C11 = 38", "E11 = 100", "C9 = Temperature (C)")>
    Public Sub ImportButtonGivesPressuresAndTemperaturesInTheChosenUnits(ByVal i_sgPressureUnit As String, ByVal i_sgTempUnit As String, ByVal ParamArray i_arrPos1() As String)
        MakeAp3({3, 1}, arrTrip)
        Import(i_sgPressureUnit, i_sgTempUnit)
        Assert.EndsWith(": Import Complete.", Assert.Single(UI.Messages))
        Has(Book()("Pos 1"), i_arrPos1)
        Has(Book()("Pos 1"), "B9 = Pressure (" & i_sgPressureUnit & ")", "E9 = Reference Pressure (" & i_sgPressureUnit & ")")
        ' 74 PSI converts to 5.10 bar, which the warning table shows as 5.1.
        If i_sgPressureUnit = "BAR" Then Has(Book()("Summary"), "B34 = 8.62 [0.00]", "C34 = 6.89 [0.00]", "D44 = 8.62", "E44 = 6.89", "D45 = 5.1")
    End Sub

    <Fact>
    Public Sub WarningsComeFromThePressureAgainstAValidReference()
        ' Position 1 only, one record a minute: pressure and reference
        Dim arrP() As Byte = {88, 87, 75, 74, 124, 125, 60, 60, 250}, arrRef() As Byte = {100, 100, 100, 100, 100, 100, 255, 0, 100}
        Dim lst As New List(Of Byte)
        For i As Integer = 0 To 8
            ' Each 12-byte record is the kind, six date bytes with minute i, then position 1's
            ' five bytes.
            lst.AddRange(New Byte() {1, 26, 1, 15, 10, i, 0, arrP(i), 20, arrRef(i), 0, 255})
        Next
        MakeAp3({1}, lst.ToArray())
        Import("PSI", "C")
        Has(Book()("Summary"), "C41 = Low Pressure", "C42 = Low Pressure", "C43 = Very Low Pressure", "C44 = High Pressure", "B41 = 1/15/2026 10:01:00 AM [mm/dd/yyyy hh:mm]",
            "B44 = 1/15/2026 10:05:00 AM [mm/dd/yyyy hh:mm]", "B34 = 60", "C34 = 100", "D34 = 8", "E34 = 1", "F34 = 4")
        ' The fourth warning is the last, so row 45 stays empty.
        Assert.DoesNotContain(Book()("Summary"), Function(sg) sg.StartsWith("C45 = "))
    End Sub

    <Fact>
    Public Sub ATruncatedFileImportsItsWholeRecords()
        ' The first 22 bytes hold the whole first record, and the next 10 are only part of the
        ' second. Only the first record is imported, giving one row per position and 3 csv lines.
        MakeAp3({3, 1}, arrTrip.Take(22 + 10).ToArray())
        Import("PSI", "C")
        Assert.EndsWith(": Import Complete.", Assert.Single(UI.Messages))
        Has(Book()("Pos 2"), "B10 = 86")
        Assert.DoesNotContain(Book()("Pos 2"), Function(sg) sg.StartsWith("A11 = "))
        Assert.Equal(3, File.ReadAllLines(Path.ChangeExtension(fsgFile, ".csv")).Length)
    End Sub

    <Theory>
    <InlineData(1000)>
    <InlineData(0)>
    Public Sub AFileWithoutHeaderOrPositionsGivesAMessage(ByVal i_iCut As Integer)
        ' 1000 bytes of "x" is shorter than the 1024-byte header. With a cut of 0, a full file is
        ' built but its mask marks no position.
        If i_iCut > 0 Then File.WriteAllText(fsgFile, New String("x"c, i_iCut)) Else MakeAp3({0}, arrTrip)
        Dim sgBook As String = Excel.Application.LastReportPath
        Import("PSI", "C")
        Assert.EndsWith(": The file '" & fsgFile & "' is not an AP3 data file (no header or no position in use). Unable to continue.", Assert.Single(UI.Messages))
        ' An unchanged report path shows that no workbook was written.
        Assert.Equal(sgBook, Excel.Application.LastReportPath)
    End Sub

End Class
