' Builds the finished workbook report: it writes a run-parameter block onto a new "Summary" sheet
' and a per-position final-readings table (with an optional alarms list) onto the first data
' sheet. It then draws one scatter chart with a series for each selected "Pos n" sheet and defines
' named ranges on those sheets. When the variant flag is set, it adds frequency and summary
' tables, conditional colour rules, a colour key, axis limits and page headers with a logo. The
' method relies on form-level state prepared earlier: the farrAllTyres selection, farrSummary
' rows, farrStartRow offsets, the fcolAlerts records and the open fxlApp/fxlBook. Every stage
' checks bSuccess and fbCancelDownload, and sgStep records progress for the shared error handler.
Imports Microsoft.Office.Interop
Imports Microsoft.VisualBasic.Compatibility
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports System.Globalization
Imports System.Math
Imports CyveVik.Common
Imports System.Threading

Partial Friend Class frmMain
    Inherits Form

#Region "Excel functions"

    Public Function Excel_SummarySheet(ByVal bFoundExtraStatus As Boolean, ByVal iInterval As Short, ByVal lLineCount() As Integer,
                                       ByVal iPosCount As Integer, Optional ByVal i_sgUnitID As String = Nothing, Optional ByVal i_sgUnitSN As String = Nothing) As Boolean
        ' lDistRow1, lDistRow2 and lPressSummRow are filled by the three secondary-table calls in
        ' the variant branch and later used to place those tables' titles.
        Dim lDistRow1 As Long, lDistRow2 As Long, lPressSummRow As Long
        ' Any runtime error from here on jumps to ErrHand, which reports it and returns False;
        ' sgStep and the numeric labels mark how far the build got.
        On Error GoTo ErrHand
        Dim bSuccess As Boolean = True
        Dim sgStep As String = ""
        Dim iNumTyres As Short = 0
        Dim iPosition As Short = 0
        Dim i As Short = 0
        Dim iTmp As Short = 0
        Dim iUnits As Short = 0
        Dim sgTmp As String = ""
        Dim rgTmp As Excel.Range
        Dim iColMargin As Short = 0
        Dim iVMCcol As Short = 0
        Dim iPressProCol As Short = 0
        Dim iMinPressure As Short, sMaxPressure As Single
        ' Row 30 is the base row for the final-readings table on the data sheet; it is pushed down
        ' below by the number of parameter rows beyond two.
        Dim lSheetStartRow As Long = 30
        ' Default chart placement and size in points; for Excel versions 12 and above they are
        ' replaced by values derived from the Summary sheet's parameter block.
        Dim iChartTop As Integer = 100
        Dim iChartHt As Integer = 250
        Dim sChartWd As Single = 0
        Dim rgFmtCond As Excel.FormatCondition
        Dim pg As Excel.PageSetup
        Dim xlSheetPos As Excel.Worksheet

        'COUNT NUMBER OF TYRES / UNITS REQUESTED
        For iUnits = 1 To fiMaxTyres
            ' Counts the selected positions (index 1 to fiMaxTyres; index 0 is not a position).
            ' iNumTyres sizes the bordered and centred table ranges and is passed on at the end.
            If farrAllTyres(iUnits) = True Then
                iNumTyres += 1
            End If
        Next

        ' The parameter collection is rebuilt from scratch each run, so pairs from an earlier
        ' export don't carry over into this summary.
        If bSuccess AndAlso Not fbCancelDownload Then
            fcolParams.RemoveAll()
            With fcolParams
                ' The date range is formatted with the "g" short date/time pattern of gOldCulture,
                ' giving both ends the same layout whatever the current thread culture is.
                .Add("Date Range", fdStartDate.ToString("g", gOldCulture) & "   to   " & fdEndDate.ToString("g", gOldCulture), "", Nothing, Nothing)

                ' Three sources give different parameter rows: a live download reads Extra Status
                ' from the serial port and uses the configured interval, an existing data-file
                ' import uses values inferred by the caller, and a pulse import lists the vehicle
                ' layout instead.
                If Not fbImportFromExistingAP3File And Not fbPulseImport Then
                    .Add("Extra Status", GetExtraStatus(SerialPort1, False), "", Nothing, Nothing)
                    .Add("Logging Interval", Val(fsgInterval) & " minutes", "", Nothing, Nothing)
                ElseIf fbImportFromExistingAP3File Then
                    .Add("Imported from data file", My.Computer.FileSystem.GetFileInfo(fsgImportFile).Name, "", Nothing, Nothing)
                    'extra status has only two possible outcomes, on or off; if off, the logging interval is unknown
                    If bFoundExtraStatus = True Then
                        .Add("Extra Status", "On", "", Nothing, Nothing)

                        ' iInterval works as a three-way code here: -1 means the rate could not be
                        ' worked out and adds no row, 0 means no repeated Extra Status was seen,
                        ' and any positive value is shown in minutes.
                        If iInterval = -1 Then
                            'Extra Status is on but the sample rate can not be calculated
                        ElseIf iInterval = 0 Then 'No repeated Extra Status
                            .Add("", "- Output of Repeated Extra Status disabled due to unknown Logging Intervals", "", Nothing, Nothing)
                        Else
                            .Add("Logging Interval", iInterval & " minutes", "", Nothing, Nothing)
                        End If
                    Else
                        .Add("Extra Status", "Off", "", Nothing, Nothing)
                        ' With Extra Status off, a zero interval is shown as "unknown" rather than
                        ' left out, so the reader still sees that the interval row was considered.
                        If iInterval = 0 Then 'no repeated extra status
                            .Add("Logging Interval", "unknown", "", Nothing, Nothing)
                        Else
                            .Add("Logging Interval", iInterval & " minutes", "", Nothing, Nothing)
                        End If
                    End If
                ElseIf fbPulseImport Then
                    .Add("Imported from data file", My.Computer.FileSystem.GetFileInfo(fsgImportFile).Name, "", Nothing, Nothing)
                    'add the vehicle layout of the imported unit to the summary
                    For Each sLayout As XMLLayouts In flstLayouts
                        ' Only the layout entry whose UnitID and UnitSN both match the optional
                        ' arguments is listed; if they are Nothing or nothing matches, no layout
                        ' row is added.
                        If sLayout.UnitID = i_sgUnitID AndAlso sLayout.UnitSN = i_sgUnitSN Then
                            sgTmp = ""
                            ' Joins each layout character with " x ", so a layout string "246"
                            ' becomes "2 x 4 x 6".
                            For Each c As Char In sLayout.Layout
                                If sgTmp.Length = 0 Then
                                    sgTmp = c
                                Else
                                    sgTmp = sgTmp & " x " & c
                                End If
                            Next
                            .Add("Vehicle Layout", sLayout.UnitID & " (" & sLayout.UnitSN & ") - " & sgTmp, "", Nothing, Nothing)
                            i += 1
                        End If
                    Next
                End If
            End With

            ' The worksheet index 1 is read before the Summary sheet is inserted in front of it,
            ' so fxlSheet_Data keeps pointing at the original first sheet afterwards.
            sgStep = "120"
120:
            fxlSheet_Data = fxlBook.Worksheets(1)
            fxlSheet_Data.Activate()
            sgStep = "121"
121:
            ' The Summary sheet is only looked up by name if xlAddWorksheet reports success;
            ' otherwise fxlSheet_Summary keeps whatever reference it already held.
            If Excel_Bas.xlAddWorksheet(fxlBook, fxlSheet_Data, "Summary", BeforeAfter.Before, False) Then
                fxlSheet_Summary = fxlBook.Worksheets("Summary")
            End If
            sgStep = "122"
122:
            ' Writes the parameter pairs from PARAM_ROW_START downward on the Summary sheet.
            Excel_Bas.AddParamsToWorksheet(fxlSheet_Summary, fcolParams, PARAM_ROW_START, 3, 8)
            ' Each parameter beyond the first two moves the table down one row; for example, five
            ' parameters give 30 + 3 = 33 as the title row and data starting on row 34.
            lSheetStartRow = lSheetStartRow + (fcolParams.Count - 2)
        End If

        'So begin filling out the data
        If bSuccess AndAlso Not fbCancelDownload Then
            ' Makes sure the summary array has a row for each position up to fiMaxTyres and nine
            ' columns (0 to 8); Preserve keeps rows already filled by the download.
            ReDim Preserve farrSummary(fiMaxTyres, 8)

            'where are we starting entering data into sheet
            flCurrRow = lSheetStartRow + 1
            ' flTmpRow remembers the header row of the table so the border, title and named-range
            ' steps after the loop can find it again once flCurrRow has advanced.
            flTmpRow = flCurrRow

            ' Row 0 is the header line and is always written; rows 1 to fiMaxTyres are written
            ' only for selected positions, so the table is compact with no gaps for unselected
            ' ones.
            For iUnits = 0 To fiMaxTyres
                sgStep = "124"
124:
                ' Columns 9 to 12 of every table row are merged into one wide cell; the header
                ' gets a full thin border, data rows only a right-hand edge.
                With fxlSheet_Data.Range(fxlSheet_Data.Cells(flCurrRow, 9), fxlSheet_Data.Cells(flCurrRow, 12))
                    .MergeCells = True
                    If iUnits = 0 Then
                        'format start column for all positions
                        .Borders.LineStyle = Excel.XlLineStyle.xlContinuous
                        .Borders.Weight = Excel.XlBorderWeight.xlThin
                        .Borders.ColorIndex = 16
                    Else
                        'format start columns for a position
                        .Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                        .Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlThin
                        .Borders(Excel.XlBordersIndex.xlEdgeRight).ColorIndex = 16
                    End If
                End With

                'OK, NOW WE CAN ENTER THE DATA INTO COLUMNS INTO ROW flCurrRow
                If iUnits = 0 Then
                    ' Header row: array columns 0 to 8 go to sheet columns 1 to 9.
                    For i = 0 To UBound(farrSummary, 2)
                        fxlSheet_Data.Cells(flCurrRow, 1 + i).value = farrSummary(iUnits, i)
                    Next
                    flCurrRow += 1
                Else
                    'Fill the columns with data from the data in memory array
                    If farrAllTyres(iUnits) = True Then
                        sgStep = "125"
125:
                        ' iPosition holds the same index as iUnits and is the one used below to
                        ' read the messages column.
                        iPosition = iUnits
                        'anything except "No Data" / "Unused" needs to be converted from PSI
                        Select Case farrSummary(iUnits, IX_SUMMARY_PRESSURE)
                            ' The pressure column holds PSI as text; the markers "250" and "251"
                            ' are replaced by a blank pressure and a "No Data" or "Unused" note in
                            ' the readings column, while other values are converted to BAR with
                            ' two decimals when BAR is the chosen unit.
                            Case "250"
                                farrSummary(iUnits, IX_SUMMARY_PRESSURE) = ""
                                farrSummary(iUnits, IX_SUMMARY_NUMREADINGS) = "No Data"
                            Case "251"
                                farrSummary(iUnits, IX_SUMMARY_PRESSURE) = ""
                                farrSummary(iUnits, IX_SUMMARY_NUMREADINGS) = "Unused"
                            Case Else
                                If fsgPressureUnit <> "PSI" Then farrSummary(iUnits, IX_SUMMARY_PRESSURE) = PSItoBAR(farrSummary(iUnits, IX_SUMMARY_PRESSURE), 2)
                        End Select

                        ' Reference pressures above 249 are written as blank; valid ones go
                        ' through the same PSI-to-BAR conversion as the actual pressure.
                        If CShort(farrSummary(iUnits, IX_SUMMARY_REFPRESSURE)) > 249 Then
                            farrSummary(iUnits, IX_SUMMARY_REFPRESSURE) = ""
                        ElseIf fsgPressureUnit <> "PSI" Then
                            farrSummary(iUnits, IX_SUMMARY_REFPRESSURE) = PSItoBAR(farrSummary(iUnits, IX_SUMMARY_REFPRESSURE), 2)
                        End If

                        ' The formula shows the live tab name of sheet "Pos n" by taking the text
                        ' after "]" in CELL("filename"), so the label follows a renamed tab;
                        ' IFERROR falls back to the literal "Pos n", for example while the
                        ' workbook has no saved filename.
                        fxlSheet_Data.Cells(flCurrRow, 1).Formula = "=IFERROR(MID(CELL(""filename"",'Pos " & iUnits & "'!$A$1),FIND(""]"",CELL(""filename"",'Pos " & iUnits & "'!$A$1))+1,255), ""Pos " & iUnits & """)"

                        ' Column 1 already holds the formula, so only array columns 1 to 8 are
                        ' copied, into sheet columns 2 to 9.
                        For i = 1 To UBound(farrSummary, 2)
                            fxlSheet_Data.Cells(flCurrRow, 1 + i).value = farrSummary(iUnits, i)
                        Next
                        sgStep = "126"
126:
                        If fsgPressureUnit <> "PSI" Then
                            ' The number format is built from Excel's own decimal separator, so
                            ' "0.00" becomes "0,00" where a comma is used and two decimals still
                            ' show for BAR values.
                            fxlSheet_Data.Cells(flCurrRow, 2).NumberFormat = "0" & fxlApp.International(Excel.XlApplicationInternational.xlDecimalSeparator) & "00"
                            fxlSheet_Data.Cells(flCurrRow, 3).NumberFormat = "0" & fxlApp.International(Excel.XlApplicationInternational.xlDecimalSeparator) & "00"
                        End If
                        ' Column 8 always gets one decimal place, whatever the pressure unit.
                        fxlSheet_Data.Cells(flCurrRow, 8).NumberFormat = "0" & fxlApp.International(Excel.XlApplicationInternational.xlDecimalSeparator) & "0"
                        'Now work out how high rows should be based on the line feeds and adjust rowheight accordingly
                        i = 0
                        ' Counts the line feeds in the messages text by repeated IndexOf from one
                        ' past the last hit until it returns -1.
                        iTmp = 0
                        iTmp = farrSummary(iPosition, IX_SUMMARY_MESSAGES).ToString.IndexOf(vbLf, iTmp)
                        While iTmp <> -1
                            i = i + 1
                            iTmp = farrSummary(iPosition, IX_SUMMARY_MESSAGES).ToString.IndexOf(vbLf, iTmp + 1)
                        End While
                        With fxlSheet_Data.Rows(flCurrRow)
                            If i > 0 Then
                                ' Row height is scaled to the number of text lines: two line feeds
                                ' mean three lines, so the height is tripled; text without line
                                ' feeds keeps the default height.
                                .RowHeight = (i + 1) * .RowHeight
                            End If
                            .VerticalAlignment = Excel.XlVAlign.xlVAlignTop
                        End With

                        'Give this Position range names
                        fxlSheet_Data.Names.Add("POS" & iUnits & "_NUMREADINGS", fxlSheet_Data.Cells(flCurrRow, 4))
                        ' These names give other sheets and formulas a fixed handle on each
                        ' position's readings count and reference pressure; in the variant branch
                        ' a formula is later written into POSn_NUMREADINGS through the Summary
                        ' sheet.
                        fxlSheet_Data.Names.Add("POS" & iUnits & "_REFPRESSURE", fxlSheet_Data.Cells(flCurrRow, 3))

                        ' The cancel flag can be set while the export runs, so it is checked after
                        ' each position and the loop stops early if so.
                        If Not bSuccess Or fbCancelDownload Then
                            Exit For
                        End If
                        flCurrRow += 1
                    End If
                End If
            Next
            'Blank line
            flCurrRow += 1
        End If

        ' Borders cover the header plus one row per selected position (iNumTyres rows), across
        ' columns 1 to 12, matching the compact layout written above.
        FormatColumnBorders(fxlSheet_Data.Range(fxlSheet_Data.Cells(flTmpRow, 1), fxlSheet_Data.Cells(flTmpRow + iNumTyres, 12)), Nothing)
        sgStep = "123"
123:
        ' Only the header row from column 1 to column 9 (the array's upper bound plus one) gets
        ' title formatting.
        FormatColumnTitles(fxlSheet_Data.Range(fxlSheet_Data.Cells(flTmpRow, 1), fxlSheet_Data.Cells(flTmpRow, 1 + UBound(farrSummary, 2))), Nothing)

        'additional named range for charting
        If fbMelteFenVersion Then
            ' In the variant branch this name joins columns 1, 6 and 8 from the header down
            ' fiMaxTyres rows, giving chart code one range with labels and two value columns.
            fxlSheet_Data.Names.Add("WARNINGS_AND_RF_CHARTDATA", fxlApp.Union(fxlSheet_Data.Range(fxlSheet_Data.Cells(flTmpRow, 1), fxlSheet_Data.Cells(flTmpRow + fiMaxTyres, 1)), fxlSheet_Data.Range(fxlSheet_Data.Cells(flTmpRow, 6), fxlSheet_Data.Cells(flTmpRow + fiMaxTyres, 6)), fxlSheet_Data.Range(fxlSheet_Data.Cells(flTmpRow, 8), fxlSheet_Data.Cells(flTmpRow + fiMaxTyres, 8))))
        End If

        ' format center alignment for valid data values
        With fxlSheet_Data.Range(fxlSheet_Data.Cells(flTmpRow + 1, 2), fxlSheet_Data.Cells(flTmpRow + 1 + iNumTyres, 8))
            ' Centring starts one row below the header and covers columns 2 to 8 of the position
            ' rows.
            .HorizontalAlignment = Excel.Constants.xlCenter
        End With

        'Also add alarms summary if there were any alarm events
        If bSuccess AndAlso Not fbCancelDownload Then
            ' fcolAlerts item 1 is the header record, so more than one item means at least one
            ' alarm row exists.
            If fiNumAlerts > 1 Then

                ' Leaves three blank rows after the readings table; the row just above the header
                ' later receives the "Pressure and Other Warnings" title.
                flCurrRow += 4
                flAlarmsHeaderRow = flCurrRow
                ' iTmp = 4 means each alarm record spans five columns (1 to 1 + 4).
                iTmp = 4

                With fxlSheet_Data
                    'Now paste column HEADERS
                    sgStep = "127"
127:
                    ' Each record's Tag holds an array; a copy of it is written across the five
                    ' cells of the row in one assignment.
                    .Range(.Cells(flAlarmsHeaderRow, 1), .Cells(flAlarmsHeaderRow, 1 + iTmp)).Value = VB6.CopyArray(fcolAlerts.Item(1).Tag)
                    flCurrRow += 1

                    'Then paste columns DATA
                    'If 20 or more, then need two blocks of data.
                    sgStep = "128"
128:
                    ' From 20 items up, the alarm rows are split into two side-by-side blocks so
                    ' the list stays about half as long.
                    If fiNumAlerts >= 20 Then
                        ' The left block takes the larger half of the data rows: 24 items give 23
                        ' rows, Ceiling(23 / 2) = 12, so items 2 to 13 go left and 14 to 24 (11
                        ' rows) go right.
                        iUnits = Ceiling((fiNumAlerts - 1) / 2)
                        For i = 2 To iUnits + 1
                            .Range(.Cells(flCurrRow, 1), .Cells(flCurrRow, 1 + iTmp)).Value = VB6.CopyArray(fcolAlerts.Item(i).Tag)
                            sgStep = "129"
129:
                            flCurrRow += 1
                            ' flTmpRow ends one row past the last left-block row; it is used after
                            ' the right block to put flCurrRow back below the longer, left block.
                            flTmpRow = flCurrRow
                        Next
                        'format left block
                        FormatColumnBorders(.Range(.Cells(flAlarmsHeaderRow + 1, 1), .Cells(flCurrRow - 1, 1 + iTmp)), Nothing)
                        sgStep = "130"
130:
                        ' Columns 4 and 5 of the left block are centred.
                        With .Range(.Cells(flAlarmsHeaderRow + 1, 4), .Cells(flCurrRow - 1, 5))
                            .HorizontalAlignment = Excel.Constants.xlCenter
                        End With

                        'add second column headers
                        flCurrRow = flAlarmsHeaderRow
                        ' The right block starts at column 7 (1 + 4 + 2), leaving column 6 empty
                        ' as a gap, and repeats the header record over columns 7 to 11.
                        .Range(.Cells(flAlarmsHeaderRow, 1 + iTmp + 2), .Cells(flAlarmsHeaderRow, 1 + iTmp + 2 + iTmp)).Value = VB6.CopyArray(fcolAlerts.Item(1).Tag)
                        flCurrRow += 1

                        'and now the second half of alarm records
                        sgStep = "131"
131:
                        ' The right block restarts one row under the shared header and takes the
                        ' remaining items up to fiNumAlerts.
                        For i = iUnits + 2 To fiNumAlerts
                            .Range(.Cells(flCurrRow, 1 + iTmp + 2), .Cells(flCurrRow, 1 + iTmp + 2 + iTmp)).Value = VB6.CopyArray(fcolAlerts.Item(i).Tag)
                            sgStep = "132"
132:
                            flCurrRow += 1
                        Next
                        'Format right block
                        FormatColumnBorders(.Range(.Cells(flAlarmsHeaderRow + 1, 1 + iTmp + 2), .Cells(flCurrRow - 1, 1 + iTmp + 2 + iTmp)), Nothing)
                        sgStep = "133"
133:
                        ' Columns 10 and 11 of the right block line up with columns 4 and 5 of the
                        ' left block and are centred the same way.
                        With .Range(.Cells(flAlarmsHeaderRow + 1, 1 + iTmp + 2 + 3), .Cells(flCurrRow - 1, 1 + iTmp + 2 + 4))
                            .HorizontalAlignment = Excel.Constants.xlCenter
                        End With
                        'format column headers
                        flCurrRow = flTmpRow

                        ' flCurrRow has already been set back from flTmpRow, so the date ranges
                        ' below reach the bottom of the longer left block.
                        FormatColumnTitles(.Range(.Cells(flAlarmsHeaderRow, 1), .Cells(flAlarmsHeaderRow, 1 + iTmp)), Nothing)
                        sgStep = "134"
134:
                        FormatColumnTitles(.Range(.Cells(flAlarmsHeaderRow, 1 + iTmp + 2), .Cells(flAlarmsHeaderRow, 1 + iTmp + 2 + iTmp)), Nothing)
                        sgStep = "135"
135:
                        ' The date columns are column 2 on the left and column 8 (1 + 4 + 3) on
                        ' the right; the setting's format string is applied in Excel's local
                        ' notation.
                        If fbFormatExcelDates Then
                            ' if formatting is specified in the settings file
                            .Range(.Cells(flAlarmsHeaderRow + 1, 2), .Cells(flCurrRow - 1, 2)).NumberFormatLocal = fsgExcelDateFormat
                            .Range(.Cells(flAlarmsHeaderRow + 1, 1 + iTmp + 3), .Cells(flCurrRow - 1, 1 + iTmp + 3)).NumberFormatLocal = fsgExcelDateFormat
                        End If
                    Else
                        ' Fewer than 20 items: every data record goes into a single block under
                        ' the header.
                        For i = 2 To fiNumAlerts
                            .Range(.Cells(flCurrRow, 1), .Cells(flCurrRow, 1 + iTmp)).Value = VB6.CopyArray(fcolAlerts.Item(i).Tag)
                            sgStep = "136"
136:
                            flCurrRow += 1
                        Next
                        'format column headers
                        FormatColumnTitles(.Range(.Cells(flAlarmsHeaderRow, 1), .Cells(flAlarmsHeaderRow, 1 + iTmp)), Nothing)
                        'format data
                        sgStep = "137"
137:
                        ' Borders run from the first data row to the last written row, flCurrRow -
                        ' 1.
                        FormatColumnBorders(.Range(.Cells(flAlarmsHeaderRow + 1, 1), .Cells(flCurrRow - 1, 1 + iTmp)), Nothing)
                        sgStep = "138"
138:
                        If fbFormatExcelDates Then
                            ' if formatting is specified in the settings file
                            .Range(.Cells(flAlarmsHeaderRow + 1, 2), .Cells(flCurrRow - 1, 2)).NumberFormatLocal = fsgExcelDateFormat
                        End If
                        With .Range(.Cells(flAlarmsHeaderRow + 1, 4), .Cells(flCurrRow - 1, 5))
                            .HorizontalAlignment = Excel.Constants.xlCenter
                        End With
                    End If
                End With
            End If
        End If

        If bSuccess AndAlso Not fbCancelDownload Then

            ' Columns are auto-fitted before the chart width is measured, so the chart matches the
            ' fitted widths.
            fxlSheet_Data.Cells.EntireColumn.AutoFit()

            sgStep = "139"
139:
            'total width of the first 12 columns is used for the chart width
            sChartWd = 0
            ' The chart width is the sum of column widths 1 to 12 in points, minus 40.
            For i = 1 To 12
                sChartWd += fxlSheet_Data.Cells(1, i).Width
            Next
            sChartWd -= 40

            With fxlSheet_Data.Cells(lSheetStartRow, 1)
                .value = "Final Readings and Statistics"
                .RowHeight = 20
                .Font.Size = 12
                .Font.Bold = True
            End With
            sgStep = "140"
140:
            ' flAlarmsHeaderRow is only positive if the alarms block was written (or was already
            ' set), so the warnings title goes just above the alarm header.
            If flAlarmsHeaderRow > 0 Then
                With fxlSheet_Data.Cells(flAlarmsHeaderRow - 1, 1)
                    .value = "Pressure and Other Warnings"
                    .RowHeight = 20
                    .Font.Size = 12
                    .Font.Bold = True
                End With
                sgStep = "141"
141:
            End If

            'Add worksheet titles
            Excel_Bas.SetWorksheetHeader(fxlSheet_Data, fxlSheet_Data.Range(fxlSheet_Data.Cells(2, 1), fxlSheet_Data.Cells(2, TITLE_COLS)), "enTIRE PressureAgent", 2, 49)

            ' The first title row names the vehicle only when a vehicle ID is set; the monitor ID
            ' is always included.
            If fsgVehID.Length = 0 Then
                Excel_Bas.SetWorksheetHeader2(fxlSheet_Data, fxlSheet_Data.Range(fxlSheet_Data.Cells(1, 1), fxlSheet_Data.Cells(1, TITLE_COLS)), "Pressure Data Extract - Monitor ID '" & fsgMonitorID & "'", 2, 49)
            Else
                Excel_Bas.SetWorksheetHeader2(fxlSheet_Data, fxlSheet_Data.Range(fxlSheet_Data.Cells(1, 1), fxlSheet_Data.Cells(1, TITLE_COLS)), "Pressure Data Extract - Vehicle '" & fsgVehID & "', Monitor ID '" & fsgMonitorID & "'", 2, 49)
            End If
            sgStep = "143"
143:
            'Calculate the offset distance for images inserted into summary sheet
            farrImageRow(0) = flCurrRow + 5

            ' farrImageRow(0) is the Summary-sheet row for the logos, placed five rows under the
            ' last written row of the data sheet.
            fxlSheet_Summary.Select()
        End If

        ' Excel charts
        sgStep = "14601"
14601:
        If bSuccess AndAlso Not fbCancelDownload Then
            sgStep = "14602"
14602:
            ' For Excel version 12 and above, the chart top is set just under the Summary sheet's
            ' first 4 + (parameter count) rows plus 17 points, and the chart is made 40 points
            ' taller.
            If fsgXLVersion >= 12 Then
                sgStep = "147"
147:
                iChartTop = fxlSheet_Summary.Range(fxlSheet_Summary.Cells(1, 1), fxlSheet_Summary.Cells(4 + fcolParams.Count, 1)).Height
                iChartTop += 17
                iChartHt += 40
            End If
            sgStep = "148"
148:
            ' The chart is created on the data sheet at 10 points from the left, using the width
            ' measured above.
            fxlChart = fxlSheet_Data.ChartObjects().Add(10, iChartTop, sChartWd, iChartHt).Chart
            sgStep = "149"
149:
            ' The legend is hidden while series are added and switched on again once styling is
            ' done.
            fxlChart.HasLegend = False
            iTmp = 0
            ' iTmp counts the selected positions in order, so the first one sets the chart source
            ' and type and each later one adds a series.
            For iUnits = 1 To fiMaxTyres
                If farrAllTyres(iUnits) = True Then
                    iPosition = iUnits
                    iTmp += 1
                    sgStep = "150"
150:
                    ' fxlSheet_Data is reused here for each "Pos n" sheet, so after this loop it
                    ' no longer refers to the summary data sheet.
                    fxlSheet_Data = fxlBook.Worksheets("Pos " & iUnits)
                    fxlSheet_Data.Select()
                    sgStep = "151"
151:
                    ' A position's data runs from farrStartRow for lLineCount rows; a start of 5
                    ' with 100 lines gives rows 5 to 104.
                    flLastRow = farrStartRow(iPosition) + lLineCount(iPosition) - 1
                    flCurrRow = farrStartRow(iPosition)
                    ' A result of -1 skips the position; the chart then gets no series for it.
                    If flLastRow <> -1 Then
                        If iTmp = 1 Then
                            sgStep = "152"
152:
                            ' The first series comes from columns 1 and 2 (time and pressure) of
                            ' the first selected sheet, with the chart type fixed as lines without
                            ' markers.
                            fxlChart.SetSourceData(fxlSheet_Data.Range(fxlSheet_Data.Cells(flCurrRow, 1), fxlSheet_Data.Cells(flLastRow, 2)), Excel.XlRowCol.xlColumns)
                            fxlChart.ChartType = Excel.XlChartType.xlXYScatterLinesNoMarkers
                            fxlChart.HasTitle = True
                            sgStep = "153"
153:
                            With fxlChart.ChartTitle
                                .Font.Color = RGB(86, 86, 86)
                                .Font.Size = 15
                                .Text = "Pressure Chart"
                            End With
                            sgStep = "154"
154:
                            ' The series just created by SetSourceData is the first in the
                            ' collection, since iTmp is 1 here.
                            fxlSeries = fxlChart.SeriesCollection(iTmp)
                            sgStep = "155"
155:
                        Else
                            'Add new series to the chart.
                            sgStep = "156"
156:
                            ' Later positions are added as new series with X values from column 1
                            ' and values from column 2 of their own sheet.
                            fxlSeries = fxlChart.SeriesCollection().NewSeries
                            fxlSeries.XValues = fxlSheet_Data.Range(fxlSheet_Data.Cells(flCurrRow, 1), fxlSheet_Data.Cells(flLastRow, 1))
                            ' An error while setting the series values is cleared, so the series
                            ' stays on the chart even if its values could not be set.
                            On Error Resume Next
                            fxlSeries.Values = fxlSheet_Data.Range(fxlSheet_Data.Cells(flCurrRow, 2), fxlSheet_Data.Cells(flLastRow, 2))
                            Err.Clear()
                            On Error GoTo ErrHand
                            sgStep = "157"
157:
                        End If
                        ' The series is named "Pos n"; the variant branch later finds it by that
                        ' name before pointing the name at a Summary cell, so this naming must
                        ' stay as it is.
                        On Error Resume Next
                        fxlSeries.Name = "Pos " & iUnits
                        With fxlSeries.Border
                            .Weight = Excel.XlBorderWeight.xlMedium
                            .LineStyle = Excel.XlLineStyle.xlContinuous
                        End With
                        sgStep = "1571"
1571:
                        ' Format.Line is reached late-bound through CObj; errors while styling are
                        ' cleared so the build still goes on.
                        CObj(fxlSeries).Format.Line.Weight = 1
                        Err.Clear()
                        On Error GoTo ErrHand
                        sgStep = "158"
158:
                    End If
                End If
            Next
            ' The chart border uses colour index 48, the same as the plot area border set below.
            fxlChart.ChartArea.AutoScaleFont = False
            fxlChart.ChartArea.Border.ColorIndex = 48
            sgStep = "159"
159:
            ' Axis titles and tick labels are set with errors ignored, so an axis that rejects a
            ' setting doesn't stop the export.
            On Error Resume Next
            fxlChart.Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary).HasTitle = True
            fxlChart.Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary).AxisTitle.Characters.Text = "Reading Date"
            fxlChart.Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary).HasTitle = True
            fxlChart.Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary).AxisTitle.Characters.Text = "Pressure (" & fsgPressureUnit & ")"
            fxlChart.Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary).TickLabels.AutoScaleFont = False
            fxlChart.Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary).TickLabels.Font.Size = 8
            On Error GoTo ErrHand
            sgStep = "160"
160:
            ' The plot area gets a thin continuous border in colour index 48 and a solid fill in
            ' colour index 43.
            With fxlChart.PlotArea.Border
                .ColorIndex = 48
                .Weight = Excel.XlBorderWeight.xlThin
                .LineStyle = Excel.XlLineStyle.xlContinuous
            End With
            sgStep = "161"
161:
            With fxlChart.PlotArea.Interior
                .ColorIndex = 43
                .PatternColorIndex = 1
                .Pattern = Excel.XlPattern.xlPatternSolid
            End With
            sgStep = "162"
162:
            With fxlChart.PlotArea
                sgStep = "163"
163:
                ' The plot area and chart area fills are switched on with scheme colours 2 and 15
                ' for fore and back.
                .Fill.Visible = Microsoft.Office.Core.MsoTriState.msoTrue
                .Fill.ForeColor.SchemeColor = 2
                .Fill.BackColor.SchemeColor = 15
                sgStep = "164"
164:
                ' Before Excel 12 the plot area is placed at a fixed top of 20 and a height of 175
                ' points to fit the default chart size.
                If fsgXLVersion < 12 Then
                    .Top = 20
                    .Height = 175
                End If
                sgStep = "165"
165:
            End With
            With fxlChart.ChartArea
                .Fill.Visible = Microsoft.Office.Core.MsoTriState.msoTrue
                .Fill.ForeColor.SchemeColor = 2
                .Fill.BackColor.SchemeColor = 15
            End With
            sgStep = "166"
166:
            'change min axis scale to 0 if below 0
            fxlChart.Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary).TickLabels.Orientation = 45
            ' The value axis is fixed at 0 only when Excel's automatic minimum is negative;
            ' otherwise it stays automatic.
            If fxlChart.Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary).MinimumScale < 0 Then
                fxlChart.Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary).MinimumScaleIsAuto = False
                fxlChart.Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary).MinimumScale = 0
            End If
            fxlChart.HasLegend = True
            ' With more than 12 legend entries the legend is moved to the top and stretched to
            ' almost the full chart height so all names stay visible.
            If fxlChart.Legend.LegendEntries().Count > 12 Then
                With fxlChart.Legend
                    .Top = 5
                    .Height = fxlChart.ChartArea.Height - 5
                End With
            End If
        End If

        If bSuccess AndAlso Not fbCancelDownload Then

            ' For each selected position this computes where its logos go and defines sheet-level
            ' named ranges over its data rows.
            For iUnits = 1 To fiMaxTyres
                If farrAllTyres(iUnits) = True Then
                    fxlSheet_Data = fxlBook.Worksheets("Pos " & iUnits)
                    fxlSheet_Data.Select()

                    ' flStartRow and flLastRow use the same start-plus-count rule as the chart; a
                    ' count of zero makes the last row one above the start.
                    flStartRow = farrStartRow(iUnits)
                    flLastRow = farrStartRow(iUnits) + lLineCount(iUnits) - 1

                    ' Logos go five rows under the data, or eleven in the variant branch.
                    If Not fbMelteFenVersion Then
                        farrImageRow(iUnits) = flLastRow + 5
                    Else
                        farrImageRow(iUnits) = flLastRow + 11
                    End If
                    'add range names for the data columns of this position
                    fxlBook.Worksheets("Pos " & iUnits).Names.Add(Name:="PRESSURE_DATA", RefersToR1C1:="='Pos " & iUnits & "'!R" & flStartRow & "C2:R" & flLastRow & "C2")
                    ' The R1C1 references fix each name to one column: pressure is column 2,
                    ' temperature 3, fault 4, reference pressure 5, signal 6 and variance 7;
                    ' FIRST_ and LAST_ names point at the first and last data row.
                    fxlBook.Worksheets("Pos " & iUnits).Names.Add(Name:="VARIANCE_DATA", RefersToR1C1:="='Pos " & iUnits & "'!R" & flStartRow & "C7:R" & flLastRow & "C7")
                    fxlBook.Worksheets("Pos " & iUnits).Names.Add(Name:="FIRST_PRESSURE", RefersToR1C1:="='Pos " & iUnits & "'!R" & flStartRow & "C2")
                    fxlBook.Worksheets("Pos " & iUnits).Names.Add(Name:="LAST_PRESSURE", RefersToR1C1:="='Pos " & iUnits & "'!R" & flLastRow & "C2")

                    fxlBook.Worksheets("Pos " & iUnits).Names.Add(Name:="FIRST_TEMP", RefersToR1C1:="='Pos " & iUnits & "'!R" & flStartRow & "C3")
                    fxlBook.Worksheets("Pos " & iUnits).Names.Add(Name:="LAST_TEMP", RefersToR1C1:="='Pos " & iUnits & "'!R" & flLastRow & "C3")

                    fxlBook.Worksheets("Pos " & iUnits).Names.Add(Name:="FIRST_FAULT", RefersToR1C1:="='Pos " & iUnits & "'!R" & flStartRow & "C4")
                    fxlBook.Worksheets("Pos " & iUnits).Names.Add(Name:="LAST_FAULT", RefersToR1C1:="='Pos " & iUnits & "'!R" & flLastRow & "C4")

                    fxlBook.Worksheets("Pos " & iUnits).Names.Add(Name:="FIRST_REFPRESSURE", RefersToR1C1:="='Pos " & iUnits & "'!R" & flStartRow & "C5")
                    fxlBook.Worksheets("Pos " & iUnits).Names.Add(Name:="LAST_REFPRESSURE", RefersToR1C1:="='Pos " & iUnits & "'!R" & flLastRow & "C5")

                    fxlBook.Worksheets("Pos " & iUnits).Names.Add(Name:="FIRST_SIGNAL", RefersToR1C1:="='Pos " & iUnits & "'!R" & flStartRow & "C6")
                    fxlBook.Worksheets("Pos " & iUnits).Names.Add(Name:="LAST_SIGNAL", RefersToR1C1:="='Pos " & iUnits & "'!R" & flLastRow & "C6")

                    fxlBook.Worksheets("Pos " & iUnits).Names.Add(Name:="FIRST_VARIANCE", RefersToR1C1:="='Pos " & iUnits & "'!R" & flStartRow & "C7")
                    fxlBook.Worksheets("Pos " & iUnits).Names.Add(Name:="LAST_VARIANCE", RefersToR1C1:="='Pos " & iUnits & "'!R" & flLastRow & "C7")
                End If
            Next

            ' The variant branch builds extra data-sheet content first, then three tables on the
            ' Summary sheet.
            If fbMelteFenVersion Then
                ' flCurrRow is set to 2 after this call; the three table calls below are passed
                ' flCurrRow and one row variable each, and the titles are later placed on
                ' lDistRow1, lDistRow2 and lPressSummRow.
                MelteFenMods_DataSheets(fxlApp, fxlBook, fxlSheet_Summary, fxlSheet_Data, farrStartRow, lLineCount, iPosCount)

                flCurrRow = 2

                'secondary tables, each records its starting row
                MelteFenMods_SummarySheet(fxlApp, fxlBook, fxlSheet_Summary, iPosCount, "PRESSURE", flCurrRow, lDistRow1)
                MelteFenMods_SummarySheet(fxlApp, fxlBook, fxlSheet_Summary, iPosCount, "VARIANCE", flCurrRow, lDistRow2)
                MelteFenMods_SummarySheet(fxlApp, fxlBook, fxlSheet_Summary, iPosCount, "SUMMARY", flCurrRow, lPressSummRow)

                ' Columns 14 to 14 + iPosCount + 3 of the Summary sheet are auto-fitted; column 17
                ' is then set narrow, column 13 doubled in width and column 14 fixed at 12.
                fxlSheet_Summary.Range(fxlSheet_Summary.Cells(flCurrRow, 14), fxlSheet_Summary.Cells(flCurrRow, 14 + iPosCount + 3)).EntireColumn.AutoFit()
                fxlSheet_Summary.Columns(17).ColumnWidth = 2.57
                fxlSheet_Summary.Columns(13).ColumnWidth += fxlSheet_Summary.Columns(13).ColumnWidth
                fxlSheet_Summary.Columns(14).ColumnWidth = 12

                ' The four ranges share one rule set; each rule has StopIfTrue, so the first rule
                ' that matches sets the colour.
                With fxlApp.Union(fxlSheet_Summary.Range("POS1_VARIANCE_RANGE"), fxlSheet_Summary.Range("POS3_VARIANCE_RANGE"), fxlSheet_Summary.Range("MAXvCOLD"), fxlSheet_Summary.Range("MAXvREF"))
                    ' Empty cells match first and get no fill, so blank cells never take a colour
                    ' from the value rules below.
                    rgFmtCond = .FormatConditions.Add(Type:=Excel.XlFormatConditionType.xlExpression, Formula1:="=(RC="""")")
                    rgFmtCond.Interior.ColorIndex = Excel.XlColorIndex.xlColorIndexNone
                    CObj(rgFmtCond).StopIfTrue = True

                    ' Ratios of 1.2 and above are red, 1.17 to 1.1999 orange and 1.14 to 1.1699
                    ' yellow; a value of 1.18, for example, is filled orange.
                    rgFmtCond = .FormatConditions.Add(Type:=Excel.XlFormatConditionType.xlCellValue, Operator:=Excel.XlFormatConditionOperator.xlGreaterEqual, Formula1:="1.2")
                    rgFmtCond.Interior.Color = RGB(255, 0, 0)
                    rgFmtCond.Font.Bold = False
                    CObj(rgFmtCond).StopIfTrue = True

                    rgFmtCond = .FormatConditions.Add(Type:=Excel.XlFormatConditionType.xlCellValue, Operator:=Excel.XlFormatConditionOperator.xlBetween, Formula1:="1.17", Formula2:="1.1999")
                    rgFmtCond.Interior.Color = RGB(255, 192, 0)
                    rgFmtCond.Font.Bold = False
                    CObj(rgFmtCond).StopIfTrue = True

                    rgFmtCond = .FormatConditions.Add(Type:=Excel.XlFormatConditionType.xlCellValue, Operator:=Excel.XlFormatConditionOperator.xlBetween, Formula1:="1.14", Formula2:="1.1699")
                    rgFmtCond.Interior.Color = RGB(255, 255, 0)
                    rgFmtCond.Font.Bold = False
                    CObj(rgFmtCond).StopIfTrue = True
                End With

                'amber, yellow and lime in order given
                With fxlApp.Union(fxlSheet_Summary.Range("PRESSURE_PCT_OF_TOT_BATCH"), fxlSheet_Summary.Range("VARIANCE_PCT_OF_TOT_BATCH"))
                    ' Percentage-of-total cells below 0.929 are orange, 0.93 to 0.989 yellow and
                    ' 0.99 and above light green; 0.95 is filled yellow.
                    rgFmtCond = .FormatConditions.Add(Type:=Excel.XlFormatConditionType.xlCellValue, Operator:=Excel.XlFormatConditionOperator.xlLess, Formula1:="0.929")
                    rgFmtCond.Interior.Color = RGB(255, 192, 0)
                    rgFmtCond.Font.Bold = False
                    CObj(rgFmtCond).StopIfTrue = True

                    rgFmtCond = .FormatConditions.Add(Type:=Excel.XlFormatConditionType.xlCellValue, Operator:=Excel.XlFormatConditionOperator.xlBetween, Formula1:="0.93", Formula2:="0.989")
                    rgFmtCond.Interior.Color = RGB(255, 255, 0)
                    rgFmtCond.Font.Bold = False
                    CObj(rgFmtCond).StopIfTrue = True

                    rgFmtCond = .FormatConditions.Add(Type:=Excel.XlFormatConditionType.xlCellValue, Operator:=Excel.XlFormatConditionOperator.xlGreaterEqual, Formula1:="0.99")
                    rgFmtCond.Interior.Color = RGB(201, 231, 167)
                    rgFmtCond.Font.Bold = False
                    CObj(rgFmtCond).StopIfTrue = True
                End With

                'table titles
                With fxlSheet_Summary.Cells(lDistRow1, 14)
                    ' Each table title goes in column 14 of the row recorded for that table, and
                    ' the frequency and summary titles include the pressure unit.
                    .Value = "Frequency Distribution: Actual Pressure by Position (" & fsgPressureUnit & ")"
                    .Font.Bold = True
                    .Font.Size = 12
                    .HorizontalAlignment = Excel.Constants.xlLeft
                End With

                With fxlSheet_Summary.Cells(lDistRow2, 14)
                    .Value = "Frequency Distribution: Variance from Reference Pressure by Position"
                    .Font.Bold = True
                    .Font.Size = 12
                    .HorizontalAlignment = Excel.Constants.xlLeft
                End With

                With fxlSheet_Summary.Cells(lPressSummRow, 14)
                    .Value = "Pressure Summary by Position (" & fsgPressureUnit & ")"
                    .Font.Bold = True
                    .Font.Size = 12
                    .HorizontalAlignment = Excel.Constants.xlLeft
                End With

                'explanation of the colour coding goes below the Max vs Ref table
                rgTmp = fxlSheet_Summary.Range("MAXvREF")
                ' The colour key starts three rows below the MAXvREF table: a table at row 40 with
                ' 5 rows puts the heading on row 48.
                iTmp = rgTmp.Row + rgTmp.Rows.Count + 3
                With fxlSheet_Summary.Cells(iTmp, 14)
                    .Value = "Explanation of Colour Coding"
                    .Font.Bold = True
                    .Font.Size = 11
                    .Font.Name = "Arial Black"
                End With

                iTmp += 1
                With fxlSheet_Summary.Cells(iTmp, 14)
                    .Value = "Position 1 Only"
                    .Font.Bold = True
                    .Font.Size = 11
                End With

                iTmp += 1
                With fxlSheet_Summary.Cells(iTmp, 14)
                    .Value = "Reading Interval (Far right column)"
                    .Font.Size = 11
                End With

                ' Each key entry shows its colour in column 14, the colour's name in column 15 and
                ' the meaning in column 18, one row per entry.
                iTmp += 1
                With fxlSheet_Summary.Cells(iTmp, 14)
                    .Interior.Color = RGB(146, 208, 80)
                    .Interior.Pattern = Excel.XlPattern.xlPatternSolid
                End With
                With fxlSheet_Summary.Cells(iTmp, 15)
                    .Value = "Green"
                    .Font.Size = 11
                End With
                With fxlSheet_Summary.Cells(iTmp, 18)
                    .Value = "Indicates a short break, tyres may not be ""cold"""
                    .Font.Size = 11
                End With

                ' RGB(0,176,240) represents Light Blue
                iTmp += 1
                With fxlSheet_Summary.Cells(iTmp, 14)
                    .Interior.Color = RGB(0, 176, 240)
                    .Interior.Pattern = Excel.XlPattern.xlPatternSolid
                End With
                With fxlSheet_Summary.Cells(iTmp, 15)
                    .Value = "Blue"
                    .Font.Size = 11
                End With
                With fxlSheet_Summary.Cells(iTmp, 18)
                    .Value = "Indicates long break tyres will be cold"
                    .Font.Size = 11
                End With

                iTmp += 2
                With fxlSheet_Summary.Cells(iTmp, 14)
                    .Value = "Reading Date+Time (First/left column)"
                    .Font.Size = 11
                End With

                iTmp += 1
                With fxlSheet_Summary.Cells(iTmp, 14)
                    .Interior.Color = RGB(0, 176, 240)
                    .Interior.Pattern = Excel.XlPattern.xlPatternSolid
                End With
                With fxlSheet_Summary.Cells(iTmp, 15)
                    .Value = "Blue"
                    .Font.Size = 11
                End With
                With fxlSheet_Summary.Cells(iTmp, 18)
                    .Value = "Indicates a ""cold pressure"" reading"
                    .Font.Size = 11
                End With

                iTmp += 1
                With fxlSheet_Summary.Cells(iTmp, 14)
                    .Interior.Color = RGB(255, 255, 0)
                    .Interior.Pattern = Excel.XlPattern.xlPatternSolid
                End With
                With fxlSheet_Summary.Cells(iTmp, 15)
                    .Value = "Yellow"
                    .Font.Size = 11
                End With
                With fxlSheet_Summary.Cells(iTmp, 18)
                    .Value = "Indicates that a zero reading has been removed (not a flat tyre)"
                    .Font.Size = 11
                End With

                iTmp += 2
                With fxlSheet_Summary.Cells(iTmp, 14)
                    .Value = "All Tabs"
                    .Font.Bold = True
                    .Font.Size = 11
                End With
                With fxlSheet_Summary.Cells(iTmp, 15)
                    .Value = "(Pressure Variance column)"
                    .Font.Size = 11
                    .InsertIndent(2)
                End With

                iTmp += 1
                With fxlSheet_Summary.Cells(iTmp, 14)
                    .Value = "Summary Tab"
                    .Font.Bold = True
                    .Font.Size = 11
                End With
                With fxlSheet_Summary.Cells(iTmp, 15)
                    .Value = "(Max vs Cold & Max vs Ref table above)"
                    .Font.Size = 11
                    .InsertIndent(2)
                End With

                iTmp += 1
                With fxlSheet_Summary.Cells(iTmp, 14)
                    .Interior.Color = RGB(255, 255, 0)
                    .Interior.Pattern = Excel.XlPattern.xlPatternSolid
                End With
                With fxlSheet_Summary.Cells(iTmp, 15)
                    .Value = "Yellow"
                    .Font.Size = 11
                End With
                With fxlSheet_Summary.Cells(iTmp, 18)
                    .Value = "Pressure change is at ""be aware"" level"
                    .Font.Size = 11
                End With

                iTmp += 1
                With fxlSheet_Summary.Cells(iTmp, 14)
                    .Interior.Color = RGB(255, 192, 0)
                    .Interior.Pattern = Excel.XlPattern.xlPatternSolid
                End With
                With fxlSheet_Summary.Cells(iTmp, 15)
                    .Value = "Orange"
                    .Font.Size = 11
                End With
                With fxlSheet_Summary.Cells(iTmp, 18)
                    .Value = "Pressure change is at ""be alert"" level"
                    .Font.Size = 11
                End With

                iTmp += 1
                With fxlSheet_Summary.Cells(iTmp, 14)
                    .Interior.Color = RGB(255, 0, 0)
                    .Interior.Pattern = Excel.XlPattern.xlPatternSolid
                End With
                With fxlSheet_Summary.Cells(iTmp, 15)
                    .Value = "Red"
                    .Font.Size = 11
                End With
                With fxlSheet_Summary.Cells(iTmp, 18)
                    .Value = "Pressure change is at ""ALERT"" level"
                    .Font.Size = 11
                End With

                'find the lowest minimum and highest maximum pressure for the chart axis
                iMinPressure = -999
                ' -999 marks "no value found yet", so the first valid MIN_PRESSURE or MAX_PRESSURE
                ' found on a position sheet is always taken.
                sMaxPressure = -999
                ' Positions without a MIN_PRESSURE or MAX_PRESSURE name, or with an empty value
                ' there, leave the limits as they are.
                For iUnits = 1 To fiMaxTyres
                    If farrAllTyres(iUnits) = True Then
                        If Excel_Bas.ExcelRangeExists(fxlBook.Worksheets("Pos " & iUnits), "MIN_PRESSURE") Then
                            If fxlBook.Worksheets("Pos " & iUnits).Range("MIN_PRESSURE").Value.ToString.Length > 0 Then
                                ' The minimum is rounded to a whole number when taken; the maximum
                                ' keeps its decimals.
                                If iMinPressure = -999 Or iMinPressure > fxlBook.Worksheets("Pos " & iUnits).Range("MIN_PRESSURE").Value Then
                                    iMinPressure = Round(fxlBook.Worksheets("Pos " & iUnits).Range("MIN_PRESSURE").Value)
                                End If
                            End If
                        End If
                        If Excel_Bas.ExcelRangeExists(fxlBook.Worksheets("Pos " & iUnits), "MAX_PRESSURE") Then
                            If fxlBook.Worksheets("Pos " & iUnits).Range("MAX_PRESSURE").Value.ToString.Length > 0 Then
                                If sMaxPressure = -999 Or sMaxPressure < fxlBook.Worksheets("Pos " & iUnits).Range("MAX_PRESSURE").Value Then
                                    sMaxPressure = fxlBook.Worksheets("Pos " & iUnits).Range("MAX_PRESSURE").Value
                                End If
                            End If
                        End If
                        ' The series is found by the name "Pos n" given when it was added, then
                        ' renamed to a formula pointing at the SERIESn_NAME cell on the Summary
                        ' sheet, so the legend follows that cell.
                        fxlSeries = fxlChart.SeriesCollection("Pos " & iUnits)
                        fxlSeries.Name = "=Summary!" & fxlSheet_Summary.Range("SERIES" & iUnits & "_NAME").Address
                    End If
                Next

                ' The axis minimum is rounded down to a multiple of ten and kept at zero or above:
                ' 87 becomes 80, and a negative value becomes 0.
                If iMinPressure <> -999 Then
                    If iMinPressure Mod 10 > 0 Then iMinPressure = iMinPressure - (iMinPressure Mod 10)
                    If iMinPressure < 0 Then iMinPressure = 0
                    fxlChart.Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary).MinimumScale = iMinPressure
                End If
                ' The axis maximum gets 5 PSI of headroom, converted to BAR when BAR is the unit:
                ' 112.4 PSI gives an axis maximum of 117.4.
                If sMaxPressure <> -999 Then
                    If fsgPressureUnit <> "PSI" Then
                        sMaxPressure = sMaxPressure + PSItoBAR(5, 2)
                    Else
                        sMaxPressure += 5
                    End If
                    fxlChart.Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary).MaximumScale = sMaxPressure
                End If
                ' The header picture needs a file on disk, so the logo resource is saved under a
                ' ".jpg" name built from a new temporary file name.
                sgTmp = IO.Path.GetTempFileName & ".jpg"
                My.Resources.MelteFenLogo.Save(sgTmp)
                'logo and titles in the header of every worksheet
                For Each fxlSheet_Data In fxlBook.Worksheets
                    ' The loop variable is fxlSheet_Data itself, so every worksheet gets the logo
                    ' header, a centred title, "Page n of N" and a date/time footer, and
                    ' fxlSheet_Data ends on the last sheet.
                    pg = fxlSheet_Data.PageSetup
                    ' RightHeaderPicture is reached late-bound through CObj; "&G" in the right
                    ' header is where Excel draws that picture.
                    CObj(pg).RightHeaderPicture.Filename = sgTmp
                    pg.RightHeader = "&G"
                    pg.CenterHeader = "&""Arial""&16Tyre Pressure Analysis"
                    pg.RightFooter = "Page &P of &N"
                    pg.LeftFooter = "Controlled Document; &D &T"
                    pg = Nothing
                Next
                ' The headers hold the picture now, so the .jpg and the empty file named before it go.
                My.Computer.FileSystem.DeleteFile(sgTmp)
                My.Computer.FileSystem.DeleteFile(IO.Path.ChangeExtension(sgTmp, Nothing))
                For iUnits = 1 To fiMaxTyres
                    If farrAllTyres(iUnits) = True Then
                        With fxlSheet_Summary.Range("POS" & iUnits & "_NUMREADINGS")
                            ' In the variant branch the readings count cell for each position
                            ' becomes a live formula over that sheet's COUNT_READINGS name,
                            ' showing 0 if the name can't be resolved.
                            .Formula = "=IFERROR('Pos " & iUnits & "'!COUNT_READINGS, 0)"
                        End With
                    End If
                Next
            End If
        End If

        If bSuccess AndAlso Not fbCancelDownload Then
            'logo positions
            iColMargin = 10
            ' Logo x-positions: the first logo is 10 points in, the next starts after the first
            ' logo's width plus 40, and the third column is only set in the variant branch.
            iVMCcol = iColMargin + My.Resources.QUALALIALogo.Width + 40
            If fbMelteFenVersion Then
                iPressProCol = iVMCcol + My.Resources.GalviLioLogo_Tyre.Width + 40
            End If

            ' On the Summary sheet the logos go at farrImageRow(0), or six rows lower in the
            ' variant branch.
            If Not fbMelteFenVersion Then
                AddLogosToWorksheet(fxlSheet_Summary, farrImageRow(0), iColMargin, iVMCcol, iPressProCol)
            Else
                'set 6 rows lower for a better look
                AddLogosToWorksheet(fxlSheet_Summary, farrImageRow(0) + 6, iColMargin, iVMCcol, iPressProCol)
            End If

            ' Each selected "Pos n" sheet gets logos at the row worked out for it in the
            ' named-range loop.
            For iUnits = 1 To fiMaxTyres
                If farrAllTyres(iUnits) Then
                    xlSheetPos = fxlBook.Worksheets("Pos " & iUnits)
                    AddLogosToWorksheet(xlSheetPos, farrImageRow(iUnits), iColMargin, iVMCcol, iPressProCol)
                End If
            Next
        End If

        If bSuccess AndAlso Not fbCancelDownload Then
            'NOW MOVE TO FIRST SHEET AND FIRST CELL SO THAT PEOPLE SEE CORRECT STARTING LOCATION
            sgStep = "167"
167:
            ' Each position sheet is selected and scrolled to A1 so the workbook opens at the top
            ' of every tab, and the Summary sheet is selected last so it is the active one.
            For iUnits = 1 To fiMaxTyres
                If farrAllTyres(iUnits) = True Then
                    With fxlBook.Worksheets("Pos " & iUnits)
                        .Select()
                        .Range("A1").Select()
                    End With
                End If
            Next

            fxlSheet_Summary.Select()
            fxlSheet_Summary.Range("A1").Select()

            sgStep = "168"
168:
            ' Calculation is set to automatic and screen updating and visibility are turned on
            ' only here, after all content is written, so the user sees the finished workbook.
            fxlApp.ActiveWindow.ScrollRow = 1
            fxlSheet_Summary.Activate()
            fxlApp.Calculation = Excel.XlCalculation.xlCalculationAutomatic
            fxlApp.ScreenUpdating = True
            fxlApp.Visible = True
            CultureInfoOFF()

            sgStep = "169"
169:
            ' The Excel culture comes from Excel's UI language ID, which can differ from the
            ' thread culture listed next to it in the Comments property.
            Dim CurrentExcelCultureInfo As New CultureInfo(fxlApp.LanguageSettings.LanguageID(Microsoft.Office.Core.MsoAppLanguageID.msoLanguageIDUI))
            sgTmp = "Date Created: " & Now.ToString("s") & vbCrLf & "App Version: " & gsgVersion &
                    vbCrLf & "Excel Version: " & fsgXLVersion & vbCrLf & "System Culture: " & Thread.CurrentThread.CurrentCulture.EnglishName & vbCrLf & "Excel Culture: " & CurrentExcelCultureInfo.EnglishName
            ' A record of the creation time (in "s" sortable format), app and Excel versions and
            ' both cultures is stored in the workbook's built-in Comments property.
            fxlBook.BuiltinDocumentProperties("Comments") = sgTmp
        End If
        ' CallHome runs whenever the code gets this far, including after a cancel, but not when an
        ' error has jumped to ErrHand.
        CallHome(fsgMonitorID, iNumTyres, fbPulseImport)

        ' bSuccess starts True and no shown step sets it False, so reaching this line returns
        ' True; failures reach the caller only through ErrHand.
        Excel_SummarySheet = bSuccess
        Exit Function
ErrHand:
        ' The error is reported under this function's name and False is returned; everything
        ' written before the error stays in the workbook.
        gnErrWhere("Excel_SummarySheet()", Nothing, "")
        Excel_SummarySheet = False
        Exit Function
        Resume
    End Function
#End Region

End Class
