Option Strict Off
Option Explicit On

''' <summary>
''' Most routines trap their own errors, report them through gnErrWhere, and return False, 0, "" or
''' Nothing instead of raising, so callers must check results.
''' </summary>
Module Excel_Bas

  Public Enum BeforeAfter
    Before
    After
  End Enum
  ' ******************************************************************************************
  ' * Abstract:   VB functions for interfacing to Microsoft Office 2000.
  ' ******************************************************************************************

  ' o SUBROUTINES FUNCTIONS
  ' --------------------------------------------------------------------------------------
  Public Function xlAddWorksheet(ByRef io_xlBook As Excel.Workbook, ByRef io_xlWorksheet As Excel.Worksheet, Optional ByRef i_sgSheetName As String = "", Optional ByVal i_BeforeOrAfter As BeforeAfter = BeforeAfter.After, Optional ByVal i_bFitToPagesTall As Boolean = True) As Boolean
    ' -----------------------------------------------------------------------------------
    ' Description:    Adds a new worksheet to " " and sets it's
    ' Parameters:     Excel workbook, worksheet object to modify, [optional] worksheet name
    '                 [optional] position for sheet. Uses Macro  BeforeAfter.BEFORE || BeforeAfter.AFTER
    ' Returns:        TRUE/FALSE
    ' Notes:          This method AUTOMATICALLY sets the ActiveSheet to the io_xlWorksheet.
    '                 This means that you can start working with a reference to the new sheet
    '                 immediately. This is however different from the behaviour in earlier
    '                 versions of this fucntion.
    ' -----------------------------------------------------------------------------------
    On Error GoTo L0

    ' The position is relative to the workbook's active sheet, and Excel activates the sheet it
    ' adds, so repeated After calls append sheets in call order.
    If i_BeforeOrAfter = BeforeAfter.After Then
      io_xlWorksheet = io_xlBook.Sheets.Add(, io_xlBook.ActiveSheet)                    ' Add a new sheet after the active sheet
    Else
      io_xlWorksheet = io_xlBook.Sheets.Add(io_xlBook.ActiveSheet)                      ' Add a new sheet before the active sheet
    End If

    ' An empty name keeps Excel's default name. A duplicate or invalid name raises an error, so
    ' False is returned although the sheet has already been added.
    If Len(i_sgSheetName) > 0 Then
      io_xlWorksheet.Name = i_sgSheetName
    End If

    ' The sheet is always set to portrait without page numbers. Call xlSheetPageSetup again
    ' afterwards for other settings.
    Call xlSheetPageSetup(io_xlWorksheet, Excel.XlPageOrientation.xlPortrait, i_bFitToPagesTall, False)

    xlAddWorksheet = True
    Exit Function

L0:
    Call gnErrWhere("xlAddWorksheet()", Nothing, "")
    xlAddWorksheet = False
    Exit Function
    Resume
  End Function
  ' --------------------------------------------------------------------------------------
  Public Function xlNewWorkbook(ByRef i_xlApp As Excel.Application, ByRef io_xlBook As Excel.Workbook, ByRef i_iNumSheets As Object, Optional ByRef i_arrSheetNames As Object = Nothing, Optional ByVal i_bFitToPagesTall As Boolean = True) As Boolean
    ' --------------------------------------------------------------------------------------
    ' Description:    Configure a new excel workbook
    ' Parameters:     Excel application reference
    '                 Address to store selected sheet workbook to
    '                 Number of sheets required in the workbook
    '                 Optional array of sheet names
    ' Returns:        TRUE/FALSE, setting io_sgBookName
    ' --------------------------------------------------------------------------------------
    On Error GoTo L0

    io_xlBook = i_xlApp.Workbooks.Add()

    ' Workbooks.Add starts with the user's default sheet count, so the count is corrected both
    ' ways. With 3 default sheets, a request of 5 adds two and a request of 1 deletes two.
    If io_xlBook.Sheets.Count < i_iNumSheets Then
      While io_xlBook.Sheets.Count < i_iNumSheets
        ' The position of these sheets does not matter, because names are assigned by index
        ' afterwards.
        io_xlBook.Sheets.Add()
      End While
    ElseIf io_xlBook.Sheets.Count > i_iNumSheets Then
      ' Alerts are turned off so Excel's delete confirmation does not stop the automation.
      i_xlApp.DisplayAlerts = False
      While io_xlBook.Sheets.Count > i_iNumSheets
        ' Sheets are deleted from the end. Excel will not remove the last remaining sheet, so a
        ' request of 0 or less ends in L0 and returns False.
        io_xlBook.Sheets(io_xlBook.Sheets.Count).Delete()
      End While
      i_xlApp.DisplayAlerts = True
    End If

    If IsArray(i_arrSheetNames) Then
      Dim iSht, iNumSheets As Short
      ' From here on errors no longer reach L0. A bad or duplicate name is skipped and the
      ' function still returns True.
      On Error Resume Next
      iNumSheets = UBound(i_arrSheetNames) + 1
      If Err.Number = 0 Then
        For iSht = 1 To iNumSheets
          ' Sheets are 1-based and the names array is 0-based, so sheet 1 takes element 0.
          io_xlBook.Sheets(iSht).Name = i_arrSheetNames(iSht - 1)
        Next iSht
      End If
    End If

    ' Only sheet 1 gets page setup, with page numbers off. The other sheets keep Excel defaults.
    Call xlSheetPageSetup(io_xlBook.Sheets(1), Excel.XlPageOrientation.xlPortrait, i_bFitToPagesTall)

    xlNewWorkbook = True
    Exit Function

L0:
    Call gnErrWhere("xlNewWorkbook()", Nothing, "")
    i_xlApp.DisplayAlerts = True
    xlNewWorkbook = False
    Exit Function
    Resume
  End Function
  ''' <summary>
  ''' Writes one row per parameter from i_iStartRow down. Columns 1 to i_iLabelCols are merged, bold
  ''' and right aligned, holding "ID : ". The next i_iValueCols columns are merged and hold
  ''' Description. With 2 label and 3 value columns from row 5, the first parameter uses A5:B5 and
  ''' C5:E5, and the next uses row 6. i_iStartRow is copied, so the caller's row is not advanced. An
  ''' error stops the loop and leaves the rows already written.
  ''' </summary>
  Public Sub AddParamsToWorksheet(ByRef i_xlSheet As Excel.Worksheet, ByRef i_colParams As MyCollection, ByRef i_iStartRow As Short, ByRef i_iLabelCols As Short, ByRef i_iValueCols As Short)

    On Error GoTo L0
    Dim xlRange As Excel.Range
    Dim iParam As Short
    Dim iStartRow As Short

    iStartRow = i_iStartRow

    ' Add device parameters
    For iParam = 1 To i_colParams.Count
      ' Add parameter ID last two digits
      xlRange = i_xlSheet.Range(i_xlSheet.Cells(iStartRow, 1), i_xlSheet.Cells(iStartRow, i_iLabelCols))
      ' format the cell + range
      With xlRange
        .HorizontalAlignment = Excel.Constants.xlRight
        .VerticalAlignment = Excel.Constants.xlBottom
        .WrapText = False
        .Orientation = 0
        .AddIndent = False
        .ShrinkToFit = False
        .MergeCells = True
        .Font.Bold = True
      End With
      xlRange = Nothing

      ' An empty ID leaves the merged label blank, but the row is still used.
      If Len(i_colParams.Item(iParam).ID) > 0 Then
        i_xlSheet.Range(i_xlSheet.Cells(iStartRow, 1), i_xlSheet.Cells(iStartRow, i_iLabelCols)).Value = i_colParams.Item(iParam).ID & " : "
      End If
      ' Add parameter description
      xlRange = i_xlSheet.Range(i_xlSheet.Cells(iStartRow, i_iLabelCols + 1), i_xlSheet.Cells(iStartRow, i_iLabelCols + i_iValueCols))
      ' format the cell + range
      With xlRange
        .HorizontalAlignment = Excel.Constants.xlLeft
        .VerticalAlignment = Excel.Constants.xlBottom
        .WrapText = False
        .Orientation = 0
        .AddIndent = False
        .IndentLevel = 3
        .ShrinkToFit = False
        .MergeCells = True
        .Font.Bold = False
      End With
      xlRange = Nothing

      If Not IsNothing(i_colParams.Item(iParam).Tag) Then
        ' NumberFormat is set before Value so Excel interprets the incoming value under that
        ' format. A Tag of Nothing leaves the General format.
        i_xlSheet.Range(i_xlSheet.Cells(iStartRow, i_iLabelCols + 1), i_xlSheet.Cells(iStartRow, i_iLabelCols + i_iValueCols)).NumberFormat = i_colParams.Item(iParam).Tag
      End If
      i_xlSheet.Range(i_xlSheet.Cells(iStartRow, i_iLabelCols + 1), i_xlSheet.Cells(iStartRow, i_iLabelCols + i_iValueCols)).Value = i_colParams.Item(iParam).Description

      iStartRow = iStartRow + 1
    Next iParam

    Exit Sub

L0:
    Call gnErrWhere("AddParamsToWorksheet()", Nothing, "")
    Exit Sub
    Resume
  End Sub
  ' --------------------------------------------------------------------------------------
  Public Sub SetWorksheetHeader(ByRef i_xlSheet As Excel.Worksheet, ByRef i_xlRange As Excel.Range, ByRef i_sgTitle As Object, Optional ByVal i_iFontColourIndex As Integer = 2, Optional ByVal i_iBackgroundColourIndex As Integer = 1)
    ' --------------------------------------------------------------------------------------
    ' Description:    Defines the look of the page header
    ' Parameters:     Excel worksheet object reference
    '                 Range for the header colour
    '                 Text title
    '                 [Optional] Index to the colour table for the font
    '                 [Optional] Index to the colour table for the background
    ' Returns:
    ' --------------------------------------------------------------------------------------
    On Error GoTo L0
    With i_xlRange.Interior
      .ColorIndex = i_iBackgroundColourIndex          ' Background
      .Pattern = Excel.XlPattern.xlPatternSolid           ' So "pattern colour and colour" is valid.
    End With

    With i_xlRange.Font
      .Name = "Arial"
      .Bold = True
      .Size = 14
      .Strikethrough = False
      .Superscript = False
      .Subscript = False
      .OutlineFont = False
      .Shadow = False
      .Underline = Excel.XlUnderlineStyle.xlUnderlineStyleNone
      .ColorIndex = i_iFontColourIndex            ' White
    End With

    ' Write the title text
    i_xlSheet.Range("A1").Value = i_sgTitle

    Exit Sub

L0:
    Call gnErrWhere("SetWorksheetHeader()", Nothing, "")
    Exit Sub
    Resume
  End Sub

  ''' <summary>
  ''' Same styling as SetWorksheetHeader, with the title written to A2 instead of A1.
  ''' </summary>
  Public Sub SetWorksheetHeader2(ByRef i_xlSheet As Excel.Worksheet, ByRef i_xlRange As Excel.Range, ByRef i_sgTitle As Object, Optional ByVal i_iFontColourIndex As Integer = 2, Optional ByVal i_iBackgroundColourIndex As Integer = 1)
    ' --------------------------------------------------------------------------------------
    ' Description:    Defines the look of the page header
    ' Parameters:     Excel worksheet object reference
    '                 Range for the header colour
    '                 Text title
    '                 [Optional] Index to the colour table for the font
    '                 [Optional] Index to the colour table for the background
    ' Returns:
    ' --------------------------------------------------------------------------------------
    On Error GoTo L0
    With i_xlRange.Interior
      .ColorIndex = i_iBackgroundColourIndex          ' Background
      .Pattern = Excel.XlPattern.xlPatternSolid           ' So "pattern colour and colour" is valid.
    End With

    With i_xlRange.Font
      .Name = "Arial"
      .Bold = True
      .Size = 14
      .Strikethrough = False
      .Superscript = False
      .Subscript = False
      .OutlineFont = False
      .Shadow = False
      .Underline = Excel.XlUnderlineStyle.xlUnderlineStyleNone
      .ColorIndex = i_iFontColourIndex            ' White
    End With

    ' Write the title text
    i_xlSheet.Range("A2").Value = i_sgTitle

    Exit Sub

L0:
    Call gnErrWhere("SetWorksheetHeader()", Nothing, "")
    Exit Sub
    Resume
  End Sub

  ''' <summary>
  ''' A position of 0 or less gives row 0 or lower, Cells fails, and Nothing is returned after
  ''' gnErrWhere.
  ''' </summary>
  Public Function xlRowAtPosition(ByRef i_xlSheet As Excel.Worksheet, ByRef io_sTop As Single) As Excel.Range
    ' ----------------------------------------------------------------------------------
    ' Description:    Selects a row at a particular position
    ' Notes:          If io_sTop specifies a position partially down a row, then that
    '                 row is actually selected. If io_sTop is specifies a position in the gap
    '                 between two rows then the row at the top of the gap is selected.
    '                 io_sTop returns the calculated row top position
    ' ----------------------------------------------------------------------------------
    On Error GoTo L0

    ' Determine row
    Dim sRowHt As Single
    Dim sRow As Single

    ' Every row is taken to have the height of row 1, so rows resized elsewhere on the sheet shift
    ' the result.
    sRowHt = CSng(i_xlSheet.Cells(1, 1).RowHeight)

    sRow = io_sTop / sRowHt

    ' Rounds up to the row that contains the position, and an exact multiple stays on that row.
    ' With a row height of 15, a position of 40 gives 2.67 and so row 3, while 30 gives row 2.
    sRow = IIf(sRow > Int(sRow), Int(sRow) + 1, CShort(sRow))
    ' This is the row number less one times the height, which is the top edge of the chosen row: 30
    ' for row 3 above.
    io_sTop = (sRow - 1) * sRowHt

    ' Select cell
    xlRowAtPosition = i_xlSheet.Cells(sRow, 1)

    Exit Function

L0:
    Call gnErrWhere("xlRowAtPosition()", Nothing, "")
    Exit Function
    Resume
  End Function

  ''' <summary>
  ''' Heights come from nominal paper sizes at 72 points per inch. A4 portrait at 11.7 in gives
  ''' 842.4 points and landscape at 8.3 in gives 597.6. Letter gives 792 or 612.
  ''' </summary>
  Public Function xlSheet_GetPageHeight(ByRef i_xlSheet As Excel.Worksheet, Optional ByRef i_bExcludeMargins As Boolean = False) As Single
    ' ----------------------------------------------------------------------------------
    ' Description:    Returns the page height in points for the specified sheet,
    '                 noting that the pagesetup.pagesize is cleared if not specified
    '                 when the default printer is changed.
    ' ----------------------------------------------------------------------------------
    On Error GoTo L0

    Select Case i_xlSheet.PageSetup.PaperSize
      Case Excel.XlPaperSize.xlPaperA4
        If i_xlSheet.PageSetup.Orientation = Excel.XlPageOrientation.xlLandscape Then
          xlSheet_GetPageHeight = i_xlSheet.Application.InchesToPoints(8.3)
        Else
          xlSheet_GetPageHeight = i_xlSheet.Application.InchesToPoints(11.7)
        End If
      Case Excel.XlPaperSize.xlPaperLetter
        If i_xlSheet.PageSetup.Orientation = Excel.XlPageOrientation.xlLandscape Then
          xlSheet_GetPageHeight = i_xlSheet.Application.InchesToPoints(8.5)
        Else
          xlSheet_GetPageHeight = i_xlSheet.Application.InchesToPoints(11)
        End If

      Case Else
        ' Any other paper size shows a modal message box and returns 0, so callers dividing by the
        ' height must test for 0.
        MsgBox("Unsupport paper size (" & CInt(i_xlSheet.PageSetup.PaperSize) & "). Only A4 and Letter are currently supported.", MsgBoxStyle.Exclamation, "Error in xlSheet_GetPageHeight()")
        xlSheet_GetPageHeight = 0
    End Select

    Exit Function

L0:
    Call gnErrWhere("xlSheet_GetPageHeight()", Nothing, "")
    xlSheet_GetPageHeight = 0
    Exit Function
    Resume
  End Function
  ' --------------------------------------------------------------------------------------
  Public Sub xlSheetPageSetup(ByRef i_xlSheet As Excel.Worksheet, ByRef i_xlOrientation As Excel.XlOrientation, Optional ByRef i_bFitToPagesTall As Boolean = False, Optional ByRef i_bShowPageNumbers As Boolean = False)
    ' --------------------------------------------------------------------------------------
    ' Description:    Setup worksheet prior to printing
    ' Parameters:     Worksheet object and orientation
    '                 i_bFitToPagesTall optional parameter to fit the sheet to more than 1
    '                 page long (when the sheet is long).
    '                 [Optional] boolean whether to show page numbers in footer
    ' Returns:
    ' Notes:          If i_bFitToPagesTall = False, the number of pages tall property is
    '                 removed from the sheet, which results in more colums being printed
    '                 as fit into the available width. This is typical for use in the
    '                 Savelog event summary sheet.
    ' --------------------------------------------------------------------------------------
    On Error GoTo L0
    Dim xlPageSetup As Excel.PageSetup

    xlPageSetup = i_xlSheet.PageSetup

    With xlPageSetup
      If .LeftHeader <> "" Then .LeftHeader = ""
      If .CenterHeader <> "" Then .CenterHeader = ""
      If .RightHeader <> "" Then .RightHeader = ""

      If i_bShowPageNumbers Then
        ' "&P of &N" prints the page number and page count, for example "2 of 5".
        If .LeftFooter <> "&P of &N" Then .LeftFooter = "&P of &N"
      Else
        If .LeftFooter <> "" Then .LeftFooter = ""
      End If
      ' gsgVersion appears in the centre footer of every sheet set up here.
      If .CenterFooter <> "&C" & gsgVersion Then .CenterFooter = "&C" & gsgVersion
      ' "&R&D" prints the date at print time in the right section.
      If .RightFooter <> "&R&D" Then .RightFooter = "&R&D"

      If .LeftMargin <> i_xlSheet.Application.InchesToPoints(0.5) Then .LeftMargin = i_xlSheet.Application.InchesToPoints(0.5)
      If .RightMargin <> i_xlSheet.Application.InchesToPoints(0.5) Then .RightMargin = i_xlSheet.Application.InchesToPoints(0.5)
      If .TopMargin <> i_xlSheet.Application.InchesToPoints(0.5) Then .TopMargin = i_xlSheet.Application.InchesToPoints(0.5)
      If .BottomMargin <> i_xlSheet.Application.InchesToPoints(0.5) Then .BottomMargin = i_xlSheet.Application.InchesToPoints(0.5)

      ' No header margin is needed because all header sections were cleared above. The footer sits
      ' 0.1 in (7.2 points) from the edge, inside the 0.5 in (36 point) bottom margin.
      If .HeaderMargin <> 0 Then .HeaderMargin = 0
      If .FooterMargin <> i_xlSheet.Application.InchesToPoints(0.1) Then .FooterMargin = i_xlSheet.Application.InchesToPoints(0.1)

      If .PrintHeadings Then .PrintHeadings = False        ' Whether to check column and row titles.
      If .PrintGridlines Then .PrintGridlines = False
      If .PrintComments <> Excel.XlPrintLocation.xlPrintNoComments Then .PrintComments = Excel.XlPrintLocation.xlPrintNoComments ' No comments or notes
      ' Page orientation
      If .Orientation <> i_xlOrientation Then .Orientation = i_xlOrientation

      ' Fit to how many pages big
      If .Zoom <> False Then .Zoom = False
      If .FitToPagesWide <> 1 Then .FitToPagesWide = 1
      If i_bFitToPagesTall Then
        If .FitToPagesTall <> 1 Then .FitToPagesTall = 1
      Else
        ' False leaves the page count down unlimited while the width is still squeezed onto one
        ' page.
        If .FitToPagesTall <> False Then .FitToPagesTall = False
      End If
    End With

    Exit Sub

L0:
    Call gnErrWhere("xlSheetPageSetup()", Nothing, "")
    Exit Sub
    Resume
  End Sub
  ' -----------------------------------------------------------------------------------
  Public Function ExcelDateTimeFormat(ByVal i_xlApp As Excel.Application) As String
    ' -----------------------------------------------------------------------------------
    ' Description:    Generates a date/time string for use in number/string formats
    ' Parameters:     Excel application object reference
    ' Returns:        Format string
    ' Notes:          Must be consistent with output of xlsWorksheetDateToString()
    ' -----------------------------------------------------------------------------------
    On Error GoTo L0
    Dim sgDateSep As String
    Dim sgTimeSep As String

    sgDateSep = i_xlApp.International(Excel.XlApplicationInternational.xlDateSeparator)
    sgTimeSep = i_xlApp.International(Excel.XlApplicationInternational.xlTimeSeparator)

    ' Date Format
    Select Case i_xlApp.International(Excel.XlApplicationInternational.xlDateOrder)
      ' xlDateOrder 0 is month-day-year, 1 is day-month-year and 2 is year-month-day.
      Case 0
        ExcelDateTimeFormat = StrDup(2, i_xlApp.International(Excel.XlApplicationInternational.xlMonthCode)) & sgDateSep & StrDup(2, i_xlApp.International(Excel.XlApplicationInternational.xlDayCode)) & sgDateSep & StrDup(4, i_xlApp.International(Excel.XlApplicationInternational.xlYearCode))                'MM/DD/YY
      Case 1
        ExcelDateTimeFormat = StrDup(2, i_xlApp.International(Excel.XlApplicationInternational.xlDayCode)) & sgDateSep & StrDup(2, i_xlApp.International(Excel.XlApplicationInternational.xlMonthCode)) & sgDateSep & StrDup(4, i_xlApp.International(Excel.XlApplicationInternational.xlYearCode))                'DD/MM/YY
      Case 2
        ExcelDateTimeFormat = StrDup(4, i_xlApp.International(Excel.XlApplicationInternational.xlYearCode)) & sgDateSep & StrDup(2, i_xlApp.International(Excel.XlApplicationInternational.xlMonthCode)) & sgDateSep & StrDup(2, i_xlApp.International(Excel.XlApplicationInternational.xlDayCode))                'YY/MM/DD
      Case Else
        ' This is a work around to assume 4 digit year and DMY
        ExcelDateTimeFormat = StrDup(2, i_xlApp.International(Excel.XlApplicationInternational.xlDayCode)) & sgDateSep & StrDup(2, i_xlApp.International(Excel.XlApplicationInternational.xlMonthCode)) & sgDateSep & StrDup(4, i_xlApp.International(Excel.XlApplicationInternational.xlYearCode))                'DD/MM/YY
    End Select

    ' Time Format
    ExcelDateTimeFormat = ExcelDateTimeFormat & " " & StrDup(2, i_xlApp.International(Excel.XlApplicationInternational.xlHourCode)) & sgTimeSep & StrDup(2, i_xlApp.International(Excel.XlApplicationInternational.xlMinuteCode))

    If Not i_xlApp.International(Excel.XlApplicationInternational.xl24HourClock) Then
      ExcelDateTimeFormat = ExcelDateTimeFormat
    End If

    Exit Function

L0:
    Call gnErrWhere("ExcelDateTimeFormat()", Nothing, "")
    ExcelDateTimeFormat = ""
    Exit Function
    Resume
  End Function
  ' -----------------------------------------------------------------------------------
  Public Function ExcelRangeExists(ByVal xlSheet As Excel.Worksheet, ByVal R As String) As Boolean
    ' -----------------------------------------------------------------------------------
    ' Description:    Returns true if the range exists on the spreadsheet
    ' Parameters:     Range as string, e.g. "B5" or "B5:B20"
    ' -----------------------------------------------------------------------------------
    Dim Rng As Excel.Range

    On Error Resume Next
    Rng = xlSheet.Range(R)
    ExcelRangeExists = Err.Number = 0

  End Function
End Module
