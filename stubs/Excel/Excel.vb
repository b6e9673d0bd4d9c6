' Stand-in for Microsoft Excel: the Microsoft.Office.Interop.Excel types and the two Microsoft.Office.Core
' enums that the program uses, with only the members it calls. There is no Excel and no COM here. It keeps
' what the program puts into a workbook: cell values or formulas as written (it computes no formula), number
' formats, merged cells, names, charts with their series and pasted pictures. Other formatting is accepted
' and dropped. Positions and sizes follow from row heights (15 points unless set) and column widths (8.43
' characters, 48 points, unless set).
' Setting Application.Visible = True writes the application's open workbooks to a text file in the temp
' folder, prints that file's path on standard output and keeps it in Application.LastReportPath:
'   Workbook: Book1
'   Sheet: Summary                          each sheet in tab order, then its cells, names, pictures, charts
'   B5 = 98.5 [0.00]                        cells by row then column: value or formula, [number format]
'   Name: POS1_REFPRESSURE = =Summary!$C$10 the sheet's names and what they refer to (A1 style)
'   Picture: A30 left 10                    a picture pasted at the selected cell
'   Chart: Pressure Chart                   a chart (its title), then its series:
'   Series: Pos 1 = ='Pos 1'!$B$5:$B$9 | ='Pos 1'!$A$5:$A$9    name = values | x values
' Values are written as en-US text (2/25/2016 2:37:29 PM, 98.5); a line feed inside a value is written \n.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Core
    Public Enum MsoTriState : msoFalse = 0 : msoTrue = -1 : End Enum
    Public Enum MsoAppLanguageID : msoLanguageIDUI = 2 : End Enum
End Namespace

Namespace Microsoft.Office.Interop.Excel
    Public Enum Constants : xlBottom = -4107 : xlCenter = -4108 : xlLeft = -4131 : xlNone = -4142 : xlRight = -4152 : End Enum
    Public Enum XlApplicationInternational : xlDecimalSeparator = 3 : xlDateSeparator = 17 : xlTimeSeparator = 18 : xlYearCode = 19 : xlMonthCode = 20 : xlDayCode = 21 : xlHourCode = 22 : xlMinuteCode = 23 : xlDateOrder = 32 : xl24HourClock = 33 : End Enum
    Public Enum XlAutoFillType : xlFillDefault = 0 : End Enum
    Public Enum XlAxisGroup : xlPrimary = 1 : xlSecondary = 2 : End Enum
    Public Enum XlAxisType : xlCategory = 1 : xlValue = 2 : End Enum
    Public Enum XlBorderWeight : xlThin = 2 : xlMedium = -4138 : End Enum
    Public Enum XlBordersIndex : xlEdgeLeft = 7 : xlEdgeTop = 8 : xlEdgeBottom = 9 : xlEdgeRight = 10 : xlInsideVertical = 11 : End Enum
    Public Enum XlCalculation : xlCalculationAutomatic = -4105 : End Enum
    Public Enum XlChartType : xlLine = 4 : xlXYScatterLinesNoMarkers = 75 : End Enum
    Public Enum XlColorIndex : xlColorIndexNone = -4142 : End Enum
    Public Enum XlFormatConditionOperator : xlBetween = 1 : xlLess = 6 : xlGreaterEqual = 7 : End Enum
    Public Enum XlFormatConditionType : xlCellValue = 1 : xlExpression = 2 : End Enum
    Public Enum XlLegendPosition : xlLegendPositionBottom = -4107 : End Enum
    Public Enum XlLineStyle : xlContinuous = 1 : End Enum
    Public Enum XlOrientation : xlHorizontal = -4128 : End Enum
    Public Enum XlPageOrientation : xlPortrait = 1 : xlLandscape = 2 : End Enum
    Public Enum XlPaperSize : xlPaperLetter = 1 : xlPaperA4 = 9 : End Enum
    Public Enum XlPattern : xlPatternSolid = 1 : xlPatternLinearGradient = 4000 : End Enum
    Public Enum XlPrintLocation : xlPrintNoComments = -4142 : End Enum
    Public Enum XlRowCol : xlRows = 1 : xlColumns = 2 : End Enum
    Public Enum XlUnderlineStyle : xlUnderlineStyleNone = -4142 : End Enum
    Public Enum XlVAlign : xlVAlignTop = -4160 : End Enum

    Public Class Application
        ''' <summary>Path of the last workbook text file written (see the top of this file).</summary>
        Public Shared Property LastReportPath As String
        ''' <summary>How many Excel applications the program has started (each would be a process).</summary>
        Public Shared Property Started As Integer
        Private Shared iReports As Integer
        Friend iBooks As Integer
        Public ReadOnly Property Version As String = "16.0"
        Public ReadOnly Property Workbooks As New Workbooks(Me)
        Public ReadOnly Property LanguageSettings As New LanguageSettings
        Public ReadOnly Property ActiveWindow As New Look
        Public ScreenUpdating As Boolean = True, DisplayAlerts As Boolean = True, Calculation As XlCalculation = XlCalculation.xlCalculationAutomatic

        Public Sub New()
            Started += 1
        End Sub

        Public WriteOnly Property Visible As Boolean
            Set(value As Boolean)
                If value Then Report()
            End Set
        End Property

        Public Function InchesToPoints(Inches As Double) As Double
            Return Inches * 72
        End Function

        ''' <summary>
        ''' Areas from every range are added to the first range's sheet without a check. Excel's
        ''' Union fails on ranges from different sheets.
        ''' </summary>
        Public Function Union(ParamArray Args() As Range) As Range
            Return New Range(Args(0).Sheet, Args.SelectMany(Function(x) x.Areas))
        End Function

        ' Separators and date order of the current culture; the codes are those of an English Excel.
        Public Function International(Index As XlApplicationInternational) As Object
            Dim c = Globalization.CultureInfo.CurrentCulture.DateTimeFormat, p = c.ShortDatePattern.ToLower()
            Select Case Index
                Case XlApplicationInternational.xlDateSeparator : Return c.DateSeparator
                Case XlApplicationInternational.xlTimeSeparator : Return c.TimeSeparator
                Case XlApplicationInternational.xlDecimalSeparator : Return Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
                Case XlApplicationInternational.xlDateOrder : Return If(p.IndexOf("m") > p.IndexOf("d"), 1, If(p.IndexOf("y") < p.IndexOf("m"), 2, 0))
                Case XlApplicationInternational.xl24HourClock : Return c.ShortTimePattern.Contains("H")
                Case Else : Return "ymdhm".Substring(Index - XlApplicationInternational.xlYearCode, 1)
            End Select
        End Function

        Public Sub Quit()
            Workbooks.Clear()
        End Sub

        Private Sub Report()
            Dim sb As New Text.StringBuilder
            For Each b In Workbooks
                sb.AppendLine("Workbook: " & b.Name)
                For Each s As Worksheet In b.Sheets
                    sb.AppendLine("Sheet: " & s.Name)
                    For Each kv In s.Data
                        sb.AppendLine(Range.Col(kv.Key Mod Worksheet.K) & kv.Key \ Worksheet.K & " = " & Txt(kv.Value.V) & If(kv.Value.F Is Nothing, "", " [" & kv.Value.F & "]"))
                    Next
                    For Each kv In s.Names.D
                        sb.AppendLine("Name: " & kv.Key & " = " & kv.Value)
                    Next
                    For Each p In s.Pics
                        sb.AppendLine("Picture: " & p.Text & " left " & Txt(p.Left))
                    Next
                    For Each c In s.ChartObjects
                        sb.AppendLine("Chart: " & Txt(c.ChartTitle.Text))
                        For Each r In c.SeriesCollection
                            sb.AppendLine("Series: " & r.Name & " = " & Txt(r.Values) & " | " & Txt(r.XValues))
                        Next
                    Next
                Next
            Next
            iReports += 1
            LastReportPath = Path.Combine(Path.GetTempPath(), "excel-" & Process.GetCurrentProcess().Id & "-" & iReports & ".txt")
            File.WriteAllText(LastReportPath, sb.ToString())
            Console.WriteLine(LastReportPath)
        End Sub

        Friend Shared Function Txt(v As Object) As String
            If TypeOf v Is Range Then Return "=" & DirectCast(v, Range).External
            Dim f = TryCast(v, IFormattable)
            Return If(f Is Nothing, CStr(v) & "", f.ToString(Nothing, Globalization.CultureInfo.GetCultureInfo("en-US"))).Replace(vbCr, "").Replace(vbLf, "\n")
        End Function
    End Class

    Public Class LanguageSettings
        Public ReadOnly Property LanguageID(Id As Global.Microsoft.Office.Core.MsoAppLanguageID) As Integer
            Get
                Return 1033 ' an English (United States) Excel
            End Get
        End Property
    End Class

    Public Class Workbooks : Inherits List(Of Workbook)
        Private ReadOnly App As Application
        Friend Sub New(a As Application)
            App = a
        End Sub
        Public Shadows Function Add() As Workbook
            MyBase.Add(New Workbook(App))
            Return Last()
        End Function
    End Class

    ' A new workbook has one sheet, as Excel 2013 and later give by default.
    Public Class Workbook
        Friend ReadOnly App As Application, Name As String, Props As New Dictionary(Of String, Object)
        Friend iSheets As Integer
        Public ReadOnly Property Sheets As New Sheets(Me)
        Public Property ActiveSheet As Worksheet
        Friend Sub New(a As Application)
            App = a : a.iBooks += 1 : Name = "Book" & a.iBooks
            ActiveSheet = New Worksheet(Me)
            Sheets.Insert(0, ActiveSheet)
        End Sub
        Public ReadOnly Property Worksheets As Sheets
            Get
                Return Sheets
            End Get
        End Property
        ''' <summary>
        ''' Reading a property that was never set throws KeyNotFoundException. Excel's built-in
        ''' document properties exist from the start.
        ''' </summary>
        Public Property BuiltinDocumentProperties(Index As String) As Object
            Get
                Return Props(Index)
            End Get
            Set(value As Object)
                Props(Index) = value
            End Set
        End Property
        ''' <summary>
        ''' SaveChanges is ignored and nothing is saved. Excel saves the workbook when SaveChanges
        ''' is True.
        ''' </summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing)
            App.Workbooks.Remove(Me)
        End Sub
    End Class

    Public Class Sheets : Inherits List(Of Worksheet)
        Private ReadOnly Book As Workbook
        Friend Sub New(b As Workbook)
            Book = b
        End Sub
        Default Public Shadows ReadOnly Property Item(Index As Object) As Worksheet
            Get
                Return If(TypeOf Index Is String, Me.First(Function(s) String.Equals(s.Name, Index, StringComparison.OrdinalIgnoreCase)), MyBase.Item(Index - 1))
            End Get
        End Property
        ' With neither Before nor After, the sheet goes before the active sheet; the new sheet becomes active.
        Public Shadows Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing) As Worksheet
            Dim ws As New Worksheet(Book)
            Insert(If(After Is Nothing, IndexOf(If(Before, Book.ActiveSheet)), IndexOf(After) + 1), ws)
            Book.ActiveSheet = ws
            Return ws
        End Function
    End Class

    Friend Class Cell
        Public V As Object, F As String
    End Class

    Public Class Worksheet
        Friend Const K As Long = 100000 ' cell key = row * K + column
        Friend ReadOnly Book As Workbook, Data As New SortedDictionary(Of Long, Cell), Merged As New Dictionary(Of Long, Long)
        Friend ReadOnly Heights As New Dictionary(Of Integer, Double), Widths As New Dictionary(Of Integer, Double), Pics As New List(Of Picture)
        Friend Sel As Range
        Private sgName As String
        Public ReadOnly Names As New Names, PageSetup As New PageSetup
        Public ReadOnly Property ChartObjects As New ChartObjects

        Friend Sub New(b As Workbook)
            Book = b : b.iSheets += 1 : sgName = "Sheet" & b.iSheets : Sel = Cells(1, 1)
        End Sub

        Public Property Name As String
            Get
                Return sgName
            End Get
            Set(value As String)
                ' Only duplicate names are refused. Excel also rejects empty names, names over 31
                ' characters and the characters : \ / ? * [ ].
                If Book.Sheets.Any(Function(s) s IsNot Me AndAlso String.Equals(s.Name, value, StringComparison.OrdinalIgnoreCase)) Then Throw New ArgumentException("A sheet is already named " & value)
                sgName = value
            End Set
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Book.App
            End Get
        End Property

        ' An address ("A1", "$B$2:D5"), a name of this sheet, one Range, or two (the block they span).
        Public Function Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            If Cell2 IsNot Nothing Then
                Dim a = Range(Cell1).Areas(0), b = Range(Cell2).Areas(0)
                Return New Range(Me, Math.Min(a(0), b(0)), Math.Min(a(1), b(1)), Math.Max(a(2), b(2)), Math.Max(a(3), b(3)))
            End If
            If TypeOf Cell1 Is Range Then Return Cell1
            Dim sg As String = Cell1, r As Range = Nothing
            If Not Names.D.TryGetValue(sg, sg) Then Return Parse(Cell1)
            For Each p In sg.TrimStart("="c).Split(","c)
                Dim i = p.LastIndexOf("!"c), x = If(i < 0, Me, Book.Sheets(p.Substring(0, i).Trim("'"c).Replace("''", "'"))).Parse(p.Substring(i + 1))
                If r Is Nothing Then r = x Else r.Areas.AddRange(x.Areas)
            Next
            Return r
        End Function

        Private Function Parse(sg As String) As Range
            If sg.Contains(":") Then Return Range(Parse(sg.Split(":"c)(0)), Parse(sg.Split(":"c)(1)))
            ' Any row number and up to three letters pass, so A0 or ZZZ1 give a range here. Excel
            ' refuses rows past 1048576 and columns past XFD.
            Dim m = Regex.Match(sg.Replace("$", ""), "^([A-Za-z]{1,3})(\d+)$")
            If Not m.Success Then Throw New ArgumentException("No such range: " & sg)
            Dim r As Integer = m.Groups(2).Value, c = m.Groups(1).Value.ToUpper().Aggregate(0, Function(n, ch) n * 26 + AscW(ch) - 64)
            Return New Range(Me, r, c, r, c)
        End Function

        Public Function Cells(Optional Row As Object = Nothing, Optional Column As Object = Nothing) As Range
            ' Row and Column must be numbers here. A column letter such as "B", which Excel
            ' accepts, fails to convert.
            Return If(Row Is Nothing, New Range(Me, 1, 1, 1048576, 16384), New Range(Me, Row, Column, Row, Column))
        End Function

        Public Function Rows(Row As Integer) As Range
            Return New Range(Me, Row, 1, Row, 16384, 1)
        End Function

        Public Function Columns(Column As Integer) As Range
            Return New Range(Me, 1, Column, 1048576, Column, 2)
        End Function

        Public Sub [Select]()
            Book.ActiveSheet = Me
        End Sub

        Public Sub Activate()
            Book.ActiveSheet = Me
        End Sub

        Public Sub Delete()
            ' DisplayAlerts is not consulted, so the sheet goes without the confirmation Excel
            ' asks for while alerts are on.
            If Book.Sheets.Count = 1 Then Throw New InvalidOperationException("A workbook keeps at least one sheet")
            Book.Sheets.Remove(Me)
            If Book.ActiveSheet Is Me Then Book.ActiveSheet = Book.Sheets(1)
        End Sub

        ' Pastes the clipboard's picture at the selected cell.
        Public Sub Paste()
            ' Only a picture can be pasted, and only its position is kept. Excel pastes whatever
            ' the clipboard holds.
            If Not System.Windows.Forms.Clipboard.ContainsImage() Then Throw New InvalidOperationException("Paste: the clipboard holds no picture")
            Pics.Add(New Picture With {.Text = Sel.Address.Replace("$", ""), .Top = Sel.Top, .Left = Sel.Left})
        End Sub

        Public Function Pictures(Optional Index As Object = Nothing) As Object
            Return If(Index Is Nothing, CObj(Pics), Pics(Index - 1))
        End Function

        Friend Sub Put(r As Integer, c As Integer, v As Object, bFormat As Boolean)
            Dim n = r * K + c
            If Merged.ContainsKey(n) AndAlso Merged(n) <> n Then Return
            If Not Data.ContainsKey(n) Then Data(n) = New Cell
            If bFormat Then Data(n).F = v Else Data(n).V = v
        End Sub

        Friend Function Peek(r As Integer, c As Integer) As Object
            Dim x As Cell = Nothing
            Return If(Data.TryGetValue(r * K + c, x), x.V, Nothing)
        End Function

        Friend Function RowTop(r As Integer) As Double
            Return (r - 1) * 15 + Heights.Where(Function(h) h.Key < r).Sum(Function(h) h.Value - 15)
        End Function

        Friend Function ColLeft(c As Integer) As Double
            ' Widths become points as for Excel's default 11-point Calibri, whatever font is set.
            ' Width 10 gives round(10 * 7 + 5) = 75 pixels, which is 56.25 points.
            Return (c - 1) * 48 + Widths.Where(Function(w) w.Key < c).Sum(Function(w) Math.Round(w.Value * 7 + 5) * 0.75 - 48)
        End Function
    End Class

    Public Class Range
        Friend ReadOnly Sheet As Worksheet, Areas As New List(Of Integer()), Kind As Integer ' Kind: 0 cells, 1 rows, 2 columns
        Public ReadOnly Font As New Look, Interior As New Interior, Borders As New Borders, FormatConditions As New FormatConditions
        Public HorizontalAlignment, VerticalAlignment, WrapText, Orientation, AddIndent, IndentLevel, ShrinkToFit, Style As Object

        Friend Sub New(s As Worksheet, a As IEnumerable(Of Integer()), Optional k As Integer = 0)
            Sheet = s : Areas.AddRange(a) : Kind = k
        End Sub

        Friend Sub New(s As Worksheet, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer, Optional k As Integer = 0)
            Me.New(s, {New Integer() {r1, c1, r2, c2}}, k)
        End Sub

        ' Each cell as {row, column, row offset, column offset in its area}.
        Private Iterator Function All() As IEnumerable(Of Integer())
            For Each a In Areas
                For r = a(0) To a(2)
                    For c = a(1) To a(3)
                        Yield {r, c, r - a(0), c - a(1)}
                    Next
                Next
            Next
        End Function

        ' One cell gives its value, more give a 1-based 2-D array. An array set fills the cells (a 1-D
        ' array is a row), cells beyond it get #N/A; anything else goes into every cell.
        Public Property Value As Object
            Get
                Dim a = Areas(0), v = Array.CreateInstance(GetType(Object), {a(2) - a(0) + 1, a(3) - a(1) + 1}, {1, 1})
                If v.Length = 1 Then Return Sheet.Peek(a(0), a(1))
                For Each p In All()
                    v.SetValue(Sheet.Peek(p(0), p(1)), p(2) + 1, p(3) + 1)
                Next
                Return v
            End Get
            Set(v As Object)
                Dim arr = TryCast(v, Array)
                For Each p In All()
                    If arr IsNot Nothing AndAlso arr.Rank = 1 Then
                        ' The filler is the text "#N/A", not Excel's #N/A error value, so reading
                        ' the cell back gives a String.
                        v = If(p(3) < arr.Length, arr.GetValue(arr.GetLowerBound(0) + p(3)), "#N/A")
                    ElseIf arr IsNot Nothing Then
                        v = If(p(2) < arr.GetLength(0) AndAlso p(3) < arr.GetLength(1), arr.GetValue(arr.GetLowerBound(0) + p(2), arr.GetLowerBound(1) + p(3)), "#N/A")
                    End If
                    Sheet.Put(p(0), p(1), v, False)
                Next
            End Set
        End Property

        ' Formulas are kept as written, in the cell's value.
        Public WriteOnly Property Formula As Object
            Set(v As Object)
                Value = v
            End Set
        End Property

        ''' <summary>
        ''' An R1C1 formula is kept in R1C1 form, not turned into the A1 form Excel shows.
        ''' </summary>
        Public WriteOnly Property FormulaR1C1 As Object
            Set(v As Object)
                Value = v
            End Set
        End Property

        Public WriteOnly Property FormulaArray As Object
            Set(v As Object)
                Value = v
            End Set
        End Property

        Public WriteOnly Property NumberFormat As Object
            Set(v As Object)
                For Each p In All()
                    Sheet.Put(p(0), p(1), v, True)
                Next
            End Set
        End Property

        ''' <summary>
        ''' The format is kept as given, without the translation from local format codes that Excel
        ''' makes.
        ''' </summary>
        Public WriteOnly Property NumberFormatLocal As Object
            Set(v As Object)
                NumberFormat = v
            End Set
        End Property

        ''' <summary>
        ''' The name goes into this sheet's Names, so only Range on this sheet finds it. In Excel a
        ''' name set this way belongs to the workbook.
        ''' </summary>
        Public WriteOnly Property Name As String
            Set(v As String)
                Sheet.Names.Add(v, Me)
            End Set
        End Property

        ' Merging keeps only the top-left cell's content, as Excel does.
        Public WriteOnly Property MergeCells As Boolean
            Set(v As Boolean)
                For Each p In All()
                    Dim n = p(0) * Worksheet.K + p(1), t = (p(0) - p(2)) * Worksheet.K + p(1) - p(3)
                    If v Then Sheet.Merged(n) = t Else Sheet.Merged.Remove(n)
                    If v AndAlso n <> t Then Sheet.Data.Remove(n)
                Next
            End Set
        End Property

        ''' <summary>
        ''' Only the first row's height is read, where Excel gives Null for rows of different
        ''' heights. No limit is checked, while Excel refuses more than 409 points.
        ''' </summary>
        Public Property RowHeight As Double
            Get
                Return If(Sheet.Heights.ContainsKey(Row), Sheet.Heights(Row), 15)
            End Get
            Set(v As Double)
                For r = Row To Areas(0)(2)
                    Sheet.Heights(r) = v
                Next
            End Set
        End Property

        ''' <summary>
        ''' As with RowHeight, only the first column is read, mixed widths give no Null, and Excel's
        ''' limit of 255 is not checked.
        ''' </summary>
        Public Property ColumnWidth As Double
            Get
                Return If(Sheet.Widths.ContainsKey(Areas(0)(1)), Sheet.Widths(Areas(0)(1)), 8.43)
            End Get
            Set(v As Double)
                For c = Areas(0)(1) To Areas(0)(3)
                    Sheet.Widths(c) = v
                Next
            End Set
        End Property

        Public ReadOnly Property Row As Integer
            Get
                Return Areas(0)(0)
            End Get
        End Property

        Public ReadOnly Property Top As Double
            Get
                Return Sheet.RowTop(Row)
            End Get
        End Property

        Public ReadOnly Property Left As Double
            Get
                Return Sheet.ColLeft(Areas(0)(1))
            End Get
        End Property

        Public ReadOnly Property Height As Double
            Get
                Return Sheet.RowTop(Areas(0)(2) + 1) - Top
            End Get
        End Property

        Public ReadOnly Property Width As Double
            Get
                Return Sheet.ColLeft(Areas(0)(3) + 1) - Left
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Sheet, Areas, 1)
            End Get
        End Property

        Public ReadOnly Property EntireColumn As Range
            Get
                Return New Range(Sheet, 1, Areas(0)(1), 1048576, Areas(0)(3), 2)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Dim a = Areas(0)
                Return If(Kind = 2, 1, a(2) - a(0) + 1) * If(Kind = 1, 1, a(3) - a(1) + 1)
            End Get
        End Property

        ''' <summary>
        ''' Whole rows and columns keep their end cells, as in $A$1:$A$1048576, where Excel writes
        ''' $A:$A or $1:$1.
        ''' </summary>
        Public ReadOnly Property Address As String
            Get
                Return String.Join(",", Areas.Select(Function(a) A1(a(0), a(1)) & If(a(0) = a(2) AndAlso a(1) = a(3), "", ":" & A1(a(2), a(3)))))
            End Get
        End Property

        ' The address with the sheet, as a name's RefersTo or a series' source shows it.
        Friend ReadOnly Property External As String
            Get
                Dim n = Sheet.Name, q = If(Regex.IsMatch(n, "^[A-Za-z_][A-Za-z0-9_]*$"), n, "'" & n.Replace("'", "''") & "'")
                Return String.Join(",", Address.Split(","c).Select(Function(x) q & "!" & x))
            End Get
        End Property

        Friend Shared Function A1(r As Integer, c As Integer) As String
            Return "$" & Col(c) & "$" & r
        End Function

        Friend Shared Function Col(c As Integer) As String
            Return If(c > 26, Col((c - 1) \ 26), "") & ChrW(65 + (c - 1) Mod 26)
        End Function

        ' Rows fit their tallest text (15 points a line), columns their longest text (a character a
        ' width unit, plus one). Like Excel, it leaves out merged cells; formulas, not computed here, too.
        Public Sub AutoFit()
            Dim a = Areas(0), d As New Dictionary(Of Integer, Double)
            For r = a(0) To If(Kind = 1, a(2), 0)
                d(r) = 15
            Next
            For Each kv In Sheet.Data
                Dim i = CInt(If(Kind = 1, kv.Key \ Worksheet.K, kv.Key Mod Worksheet.K)), sg = Application.Txt(kv.Value.V)
                If i < a(Kind - 1) OrElse i > a(Kind + 1) OrElse Sheet.Merged.ContainsKey(kv.Key) OrElse sg.StartsWith("=") Then Continue For
                Dim ln = sg.Split({"\n"}, StringSplitOptions.None), x = If(Kind = 1, 15.0 * ln.Length, ln.Max(Function(s) s.Length) + 1.0)
                d(i) = Math.Max(x, If(d.ContainsKey(i), d(i), 0))
            Next
            For Each kv In d
                If Kind = 1 Then Sheet.Heights(kv.Key) = kv.Value Else Sheet.Widths(kv.Key) = kv.Value
            Next
        End Sub

        ''' <summary>
        ''' Values are copied as they are, with no series or dates extended as Excel's default fill
        ''' does. A multi-cell source leaves "#N/A" in Destination cells beyond its size, and a
        ''' one-cell source fills them all.
        ''' </summary>
        Public Sub AutoFill(Destination As Range, Optional Type As XlAutoFillType = XlAutoFillType.xlFillDefault)
            Destination.Value = Value
        End Sub

        Public Sub InsertIndent(InsertAmount As Integer)
            IndentLevel += InsertAmount
        End Sub

        Public Function Cells(Row As Integer, Column As Integer) As Range
            Return New Range(Sheet, Areas(0)(0) + Row - 1, Areas(0)(1) + Column - 1, Areas(0)(0) + Row - 1, Areas(0)(1) + Column - 1)
        End Function

        ''' <summary>
        ''' The sheet need not be active here. Excel's Range.Select fails on a sheet that is not
        ''' active.
        ''' </summary>
        Public Sub [Select]()
            Sheet.Sel = Me
        End Sub
    End Class

    Public Class Names
        Friend ReadOnly D As New SortedDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Sub Add(Name As String, Optional RefersTo As Object = Nothing, Optional RefersToR1C1 As Object = Nothing)
            ' The name itself is not checked, though Excel rejects spaces and names that read as
            ' cell references. Only absolute R1C1 references are converted, such as R10C3 to
            ' $C$10, and relative ones like R[1]C stay as written.
            D(Name) = If(TypeOf RefersTo Is Range, "=" & DirectCast(RefersTo, Range).External, If(RefersTo, Regex.Replace(RefersToR1C1, "R(\d+)C(\d+)", Function(m) Range.A1(m.Groups(1).Value, m.Groups(2).Value))))
        End Sub
    End Class

    Public Class ChartObjects : Inherits List(Of Chart)
        Public Shadows Function Add(Left As Double, Top As Double, Width As Double, Height As Double) As Chart
            MyBase.Add(New Chart)
            With Last().ChartArea
                .Left = Left : .Top = Top : .Width = Width : .Height = Height
            End With
            Return Last()
        End Function
    End Class

    ' Also stands for its ChartObject: ChartObjects.Add(...).Chart is the chart itself.
    Public Class Chart
        Public HasLegend, HasTitle As Boolean, ChartType As XlChartType
        Public ReadOnly ChartTitle As New Part, ChartArea As New Box, PlotArea As New Box, Legend As New Legend(Me)
        Public ReadOnly Property SeriesCollection As New SeriesCollection

        Public ReadOnly Property Chart As Chart
            Get
                Return Me
            End Get
        End Property

        Public Function Axes(Type As XlAxisType, Optional AxisGroup As XlAxisGroup = XlAxisGroup.xlPrimary) As Box
            Return New Box
        End Function

        ' By columns (the default when the block is at least as tall as it is wide) each column is a
        ' series and the first column, if there are more, their x values; by rows the same with rows.
        Public Sub SetSourceData(Source As Range, Optional PlotBy As Object = Nothing)
            Dim a = Source.Areas(0), s = Source.Sheet, bRows = If(PlotBy, If(a(2) - a(0) < a(3) - a(1), 1, 2)) = XlRowCol.xlRows, n = If(bRows, a(2) - a(0), a(3) - a(1))
            Dim L = Function(i As Integer) If(bRows, New Range(s, a(0) + i, a(1), a(0) + i, a(3)), New Range(s, a(0), a(1) + i, a(2), a(1) + i))
            SeriesCollection.Clear()
            ' Series keep the names Series1, Series2 and so on. Header text is not taken as series
            ' names as Excel does; a header row or column is plotted as values.
            For i = If(n = 0, 0, 1) To n
                With SeriesCollection.NewSeries()
                    .Values = L(i)
                    If n > 0 Then .XValues = L(0)
                End With
            Next
        End Sub
    End Class

    Public Class SeriesCollection : Inherits List(Of Series)
        Default Public Shadows ReadOnly Property Item(Index As Object) As Series
            Get
                Return If(TypeOf Index Is String, Me.First(Function(s) s.Name = Index), MyBase.Item(Index - 1))
            End Get
        End Property
        Public Function NewSeries() As Series
            Add(New Series With {.Name = "Series" & (Count + 1)})
            Return Last()
        End Function
    End Class

    Public Class Series
        Public Name As String, Values, XValues, AxisGroup As Object
        Public ReadOnly Border As New Border, Format As New Box
    End Class

    ' Formatting objects: they take what the program sets and keep it only as long as they live.
    Public Class Look
        Public ColorIndex, Color, Pattern, PatternColorIndex, LineStyle, Weight, Name, Bold, Size, Strikethrough, Superscript, Subscript, OutlineFont, Shadow, Underline As Object
        Public Text, SchemeColor, RGB, Visible, Orientation, AutoScaleFont, Position, HasTitle, MinimumScale, MinimumScaleIsAuto, MaximumScale, ScrollRow, Top, Left, Width, Height As Object
    End Class
    Public Class Border : Inherits Look : End Class
    Public Class Interior : Inherits Look
        Public Gradient As Object
    End Class
    Public Class Part : Inherits Look
        Public ReadOnly Font As New Look, Border As New Border, Interior As New Interior, Characters As New Look, ForeColor As New Look, BackColor As New Look
    End Class
    Public Class Box : Inherits Part
        Public ReadOnly Fill As New Part, AxisTitle As New Part, TickLabels As New Part, Line As New Part
    End Class
    Public Class FormatCondition : Inherits Part : End Class

    Public Class Borders : Inherits Border
        Default Public ReadOnly Property Item(Index As XlBordersIndex) As Border
            Get
                Return New Border
            End Get
        End Property
    End Class

    Public Class FormatConditions
        Public Function Add(Type As XlFormatConditionType, Optional [Operator] As Object = Nothing, Optional Formula1 As Object = Nothing, Optional Formula2 As Object = Nothing) As FormatCondition
            Return New FormatCondition
        End Function
    End Class

    Public Class Legend : Inherits Box
        Private ReadOnly Owner As Chart
        Friend Sub New(c As Chart)
            Owner = c
        End Sub
        ''' <summary>
        ''' The series themselves come back in a zero-based list, so LegendEntries()(0) is the
        ''' first. Excel gives LegendEntry objects counted from 1.
        ''' </summary>
        Public Function LegendEntries() As List(Of Series)
            Return Owner.SeriesCollection
        End Function
    End Class

    Public Class Picture : Inherits Look
        Public Function ShapeRange() As Picture
            Return Me
        End Function
    End Class

    Public Class PageSetup
        Public LeftHeader, CenterHeader, RightHeader, LeftFooter, CenterFooter, RightFooter As String
        ''' <summary>
        ''' Margins start at 0 here, not at Excel's default page margins.
        ''' </summary>
        Public LeftMargin, RightMargin, TopMargin, BottomMargin, HeaderMargin, FooterMargin As Double, PrintHeadings, PrintGridlines As Boolean
        Public PrintComments As XlPrintLocation, Orientation As XlPageOrientation = XlPageOrientation.xlPortrait, PaperSize As XlPaperSize = XlPaperSize.xlPaperLetter
        Public Zoom As Object = 100, FitToPagesWide As Object = 1, FitToPagesTall As Object = 1
    End Class
End Namespace
