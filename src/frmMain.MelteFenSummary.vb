' Builds one block of the summary worksheet for a mode string, then places charts to the right of
' it. PRESSURE, or any mode other than SUMMARY, produces editable bin edges for the front and rear
' positions, FREQUENCY counts for each active tyre, and per-tyre sums and shares of readings.
' SUMMARY produces average, minimum and maximum pressure rows, reference and cold rows, and ratios
' derived from them. Cells and ranges are registered as Excel names, and later formulas in the
' block and MelteFenMods_CreateChart refer to those names. The caller passes the start row by
' reference, gets it back advanced past the block, and also receives the block's title row.
Option Strict Off
Option Explicit On

Imports Excel = Microsoft.Office.Interop.Excel
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices.Marshal

Partial Friend Class frmMain
    Inherits Form

    ''' <summary>
    ''' i_iPosCount is the number of tyre columns: two front columns plus i_iPosCount−2 rear
    ''' columns. i_flCurrRow is read as the start row R and written back as the row after the block.
    ''' Chart placement reads row and column geometry from the fxlSheet_Summary field, not from
    ''' i_xlSheetSummary, so the two must be the same sheet for the charts to line up with the
    ''' block.
    ''' </summary>
    Public Sub MelteFenMods_SummarySheet(ByRef i_xlApp As Excel.Application, ByRef i_xlBook As Excel.Workbook, ByRef i_xlSheetSummary As Excel.Worksheet,
                                  ByVal i_iPosCount As Int16, ByVal i_sgMode As String, ByRef i_flCurrRow As Long, ByRef o_lTitleRow As Long)
        ' Any failed Excel call jumps to the handler at the end. i_flCurrRow then keeps whatever
        ' partial advance it had reached.
        On Error GoTo ErrorHandler
#Disable Warning BC42030 ' Variable 'xlPos1Title' is passed by reference before it has been assigned a value. A null reference exception could result at runtime.
#Disable Warning BC42030 ' Variable 'xlPos3Title' is passed by reference before it has been assigned a value. A null reference exception could result at runtime.

        Dim iSummaryCol As Int16, lTitleRow As Long, sMode As String, sTitle As String
        Dim sFirstSheetName As String, sSecondSheetName As String, sChartTitle As String, iCounter As Int16, iPos As Integer
        ' MelteFenMods_PosHeaders fills these by reference in the non-summary modes. In SUMMARY
        ' mode Nothing is passed, so they stay Nothing and the title writes at the end are
        ' skipped.
        Dim xlPos1Title As Excel.Range
        Dim xlPos3Title As Excel.Range, lSummaryChartDataRow As Long
        Dim lSummaryChartHeight As Long, iChartRangeCol As Integer, lChartLeft As Long, lChartTop As Long, iChartWidth As Single
        Dim xlFrontStats As Excel.Range, iLoopCount As Int16
        Dim xlFrontRefCold As Excel.Range, xlRearStats As Excel.Range, xlRearRefCold As Excel.Range
        ' These maps, and the value-axis titles below, are only built for the second chart in
        ' SUMMARY mode.
        Dim dctSeriesNames As Dictionary(Of String, String), dctSeriesAxisGroup As Dictionary(Of String, Integer)
        Dim dctColourMap As Dictionary(Of String, Integer)
        Dim dctValueAxisTitles As Dictionary(Of Integer, String)

        '-------------------------------------------------------------------------------------------------------------------------------------
        'Create summary sheets
        Dim sFormat As String

        '-------------------------------------------------------------------------------------------------------------------------------------

        iChartRangeCol = 12 + i_iPosCount + 6

        ' Any mode other than SUMMARY and PRESSURE takes the variance layout. The mode string
        ' itself is still built into every name and formula, so it must match the suffixes of the
        ' named ranges on the source sheets.
        If i_sgMode <> "SUMMARY" Then
            If i_sgMode = "PRESSURE" Then
                sMode = "PRESSURE"
                sChartTitle = "PSI Increase"
            Else
                sMode = "VARIANCE"
                sChartTitle = "% Increase"
            End If

            With i_xlSheetSummary
                ' Non-summary row map from start row R: R is the title row, R+1..R+2 hold the
                ' settings, R+4 the position headers, R+5..R+14 the bin edges and counts, R+15 the
                ' sums and R+16 the shares.
                o_lTitleRow = i_flCurrRow
                i_flCurrRow = i_flCurrRow + 1
                ' Column 14 labels the front settings and column 18 labels the rear settings. The
                ' values sit in the columns right beside them (15 and 19).
                With .Range(.Cells(i_flCurrRow, 14), .Cells(i_flCurrRow + 1, 14))
                    If i_sgMode = "PRESSURE" Then
                        .Cells(1, 1).Value = "Initial " & fsgPressureUnit
                    Else
                        .Cells(1, 1).Value = "Initial %"
                    End If
                    .Cells(2, 1).Value = "Increments"
                    .Interior.Color = VB.RGB(217, 217, 217)
                    .Interior.Pattern = Excel.XlPattern.xlPatternSolid
                End With

                With .Range(.Cells(i_flCurrRow, 18), .Cells(i_flCurrRow + 1, 18))
                    If i_sgMode = "PRESSURE" Then
                        .Cells(1, 1).Value = "Initial " & fsgPressureUnit
                    Else
                        .Cells(1, 1).Value = "Initial %"
                    End If
                    .Cells(2, 1).Value = "Increments"
                    .Interior.Color = VB.RGB(217, 217, 217)
                    .Interior.Pattern = Excel.XlPattern.xlPatternSolid
                End With
                'Store the First and Second Sheet of the workbook
                sFirstSheetName = i_xlBook.Worksheets(2).Name
                sSecondSheetName = i_xlBook.Worksheets(4).Name

                With .Range(.Cells(i_flCurrRow, 15), .Cells(i_flCurrRow + 1, 15))
                    ' Naming the cell lets the edge column further down cite it as
                    ' POS1_<mode>_INITIAL. The formula is the source sheet's average minus one
                    ' standard deviation, and IFERROR turns any error into 0. Example: an average
                    ' of 32 and a deviation of 1.5 give 30.5.
                    .Cells(1, 1).Name = "POS1_" & i_sgMode & "_INITIAL"
                    If i_sgMode = "PRESSURE" Then
                        .Cells(1, 1).Formula = "=IFERROR(('" & sFirstSheetName & "'!AVERAGE_" & i_sgMode & " - '" & sFirstSheetName & "'!STDEV_" & i_sgMode & "), 0)"
                        .Cells(1, 1).NumberFormat = "0"
                    Else
                        .Cells(1, 1).Formula = "=IFERROR(('" & sFirstSheetName & "'!AVERAGE_" & i_sgMode & " - '" & sFirstSheetName & "'!STDEV_" & i_sgMode & "),0)"
                        .Cells(1, 1).Style = "Percent"
                    End If
                    .Cells(2, 1).Name = "POS1_" & i_sgMode & "_INCREMENT"
                    If i_sgMode = "PRESSURE" Then
                        ' The increment is a plain value: 2 per bin for pressure, or 0.02 shown as
                        ' 2% for variance. Editing it shifts every edge below, because each edge
                        ' adds it to the one above.
                        .Cells(2, 1).Value = 2
                    Else
                        .Cells(2, 1).Value = 0.02
                        .Cells(2, 1).Style = "Percent"
                    End If
                    .Interior.Color = VB.RGB(146, 208, 80)
                    .Interior.Pattern = Excel.XlPattern.xlPatternSolid
                    .Borders.LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders.Weight = Excel.XlBorderWeight.xlThin
                    .Borders.ColorIndex = 1
                    .HorizontalAlignment = Excel.Constants.xlCenter
                End With

                With .Range(.Cells(i_flCurrRow, 19), .Cells(i_flCurrRow + 1, 19))
                    .Cells(1, 1).Name = "POS3_" & i_sgMode & "_INITIAL"
                    ' For the rear, the formula is only written when both named ranges exist on
                    ' the fourth sheet. Otherwise the cell keeps whatever it already held, and the
                    ' rear edges build on that.
                    If ExcelRangeExists(i_xlBook.Worksheets(4), "AVERAGE_" & i_sgMode) AndAlso ExcelRangeExists(i_xlBook.Worksheets(4), "STDEV_" & i_sgMode) Then
                        If i_sgMode = "PRESSURE" Then
                            .Cells(1, 1).Formula = "=IFERROR(('" & sSecondSheetName & "'!AVERAGE_" & i_sgMode & " - '" & sSecondSheetName & "'!STDEV_" & i_sgMode & "),0)"
                            .Cells(1, 1).NumberFormat = "0"
                        Else
                            .Cells(1, 1).Formula = "=IFERROR(('" & sSecondSheetName & "'!AVERAGE_" & i_sgMode & " - '" & sSecondSheetName & "'!STDEV_" & i_sgMode & "),0)"
                            .Cells(1, 1).Style = "Percent"
                        End If
                    End If

                    .Cells(2, 1).Name = "POS3_" & i_sgMode & "_INCREMENT"
                    If i_sgMode = "PRESSURE" Then
                        .Cells(2, 1).Value = 2
                    Else
                        .Cells(2, 1).Value = 0.02
                        .Cells(2, 1).Style = "Percent"
                    End If
                    .Interior.Color = VB.RGB(146, 208, 80)
                    .Interior.Pattern = Excel.XlPattern.xlPatternSolid
                    .Borders.LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders.Weight = Excel.XlBorderWeight.xlThin
                    .Borders.ColorIndex = 1
                    .HorizontalAlignment = Excel.Constants.xlCenter
                End With
                ' Moves to R+4, the header row.
                i_flCurrRow = i_flCurrRow + 3
                'Position 1
                iSummaryCol = 14

                If i_sgMode = "PRESSURE" Then
                    ' Both branches make the same call and differ only in the title text. The
                    ' returned title cells are filled with sTitle after the charts are made.
                    MelteFenMods_PosHeaders(i_xlSheetSummary, i_flCurrRow, iSummaryCol, i_iPosCount, xlPos1Title, xlPos3Title)
                    sTitle = "Pressure"
                Else
                    MelteFenMods_PosHeaders(i_xlSheetSummary, i_flCurrRow, iSummaryCol, i_iPosCount, xlPos1Title, xlPos3Title)
                    sTitle = "Variance"
                End If
                i_flCurrRow = i_flCurrRow + 1
                ' Remembers R+5 so the rear edge column can restart at the same row once the front
                ' column is finished.
                lTitleRow = i_flCurrRow
                .Cells(i_flCurrRow, iSummaryCol).FormulaR1C1 = "=POS1_" & i_sgMode & "_INITIAL"
                If i_sgMode = "PRESSURE" Then
                    .Cells(i_flCurrRow, iSummaryCol).NumberFormat = "0"
                Else
                    .Cells(i_flCurrRow, iSummaryCol).NumberFormat = "%"
                End If
                i_flCurrRow = i_flCurrRow + 1
                With .Cells(i_flCurrRow, iSummaryCol)
                    ' Each edge is the one above plus the increment. AutoFill copies the relative
                    ' reference down to R+14, giving ten edges. Example: with initial 30 and
                    ' increment 2, the edges are 30, 32, …, 48.
                    .FormulaR1C1 = "=R[-1]C+POS1_" & i_sgMode & "_INCREMENT"
                    If i_sgMode = "PRESSURE" Then
                        .Cells(1, 1).NumberFormat = "0"
                    Else
                        .Cells(1, 1).NumberFormat = "%"
                    End If
                    .AutoFill(i_xlSheetSummary.Range(i_xlSheetSummary.Cells(i_flCurrRow, iSummaryCol), i_xlSheetSummary.Cells(i_flCurrRow + 8, iSummaryCol)), Excel.XlAutoFillType.xlFillDefault)
                End With
                ' POS1_<mode>_RANGE covers just the ten edges and serves as the FREQUENCY bins.
                ' POS1_<mode>_CHARTDATA adds the header row and the two front tyre columns, giving
                ' 11 rows by 3 columns for the front chart.
                i_xlSheetSummary.Names.Add("POS1_" & i_sgMode & "_RANGE", RefersTo:=i_xlSheetSummary.Range(i_xlSheetSummary.Cells(i_flCurrRow - 1, iSummaryCol), i_xlSheetSummary.Cells(i_flCurrRow + 8, iSummaryCol)))
                i_xlSheetSummary.Names.Add("POS1_" & i_sgMode & "_CHARTDATA", RefersTo:=i_xlSheetSummary.Range(i_xlSheetSummary.Cells(i_flCurrRow - 2, iSummaryCol), i_xlSheetSummary.Cells(i_flCurrRow + 8, iSummaryCol + 2)))

                ' For variance, the whole edge range is restyled as Percent after the per-cell
                ' formats set above.
                If i_sgMode = "VARIANCE" Then
                    .Range("POS1_" & i_sgMode & "_RANGE").Style = "Percent"
                End If

                ' Steps back to R+4 so the header and the ten edges are formatted as one 11-row
                ' block.
                i_flCurrRow = i_flCurrRow - 2
                With .Range(.Cells(i_flCurrRow, iSummaryCol), .Cells(i_flCurrRow + 10, iSummaryCol))
                    .Font.Bold = True
                    .HorizontalAlignment = Excel.Constants.xlCenter
                    .Interior.Color = VB.RGB(217, 217, 217)
                    .Interior.Pattern = Excel.XlPattern.xlPatternSolid
                    'Edge Lines
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).ColorIndex = 16
                End With

                ' Restarts at R+5 to build the rear edge column in column 18, with the same chain
                ' as the front.
                i_flCurrRow = lTitleRow
                .Cells(i_flCurrRow, 18).FormulaR1C1 = "=POS3_" & i_sgMode & "_INITIAL"
                If i_sgMode = "PRESSURE" Then
                    .Cells(i_flCurrRow, 18).NumberFormat = "0"
                Else
                    .Cells(i_flCurrRow, 18).NumberFormat = "%"
                End If

                i_flCurrRow = i_flCurrRow + 1
                With .Cells(i_flCurrRow, 18)
                    .FormulaR1C1 = "=R[-1]C+POS3_" & i_sgMode & "_INCREMENT"
                    If i_sgMode = "PRESSURE" Then
                        .Cells(1, 1).NumberFormat = "0"
                    Else
                        .Cells(1, 1).NumberFormat = "%"
                    End If
                    .AutoFill(i_xlSheetSummary.Range(i_xlSheetSummary.Cells(i_flCurrRow, 18), i_xlSheetSummary.Cells(i_flCurrRow + 8, 18)), Excel.XlAutoFillType.xlFillDefault)
                End With
                i_xlSheetSummary.Names.Add("POS3_" & i_sgMode & "_RANGE", RefersTo:=i_xlSheetSummary.Range(i_xlSheetSummary.Cells(i_flCurrRow - 1, 18), i_xlSheetSummary.Cells(i_flCurrRow + 8, 18)))
                ' The rear chart data runs from the edge column 18 to column 16 + i_iPosCount.
                ' With 6 positions that is columns 18..22: the edges plus four rear tyres.
                i_xlSheetSummary.Names.Add("POS3_" & i_sgMode & "_CHARTDATA", RefersTo:=i_xlSheetSummary.Range(i_xlSheetSummary.Cells(i_flCurrRow - 2, 18), i_xlSheetSummary.Cells(i_flCurrRow + 8, 18 + i_iPosCount - 2)))
                If i_sgMode = "VARIANCE" Then
                    .Range("POS3_" & i_sgMode & "_RANGE").Style = "Percent"
                End If

                i_flCurrRow = i_flCurrRow - 2
                With .Range(.Cells(i_flCurrRow, 18), .Cells(i_flCurrRow + 10, 18))
                    .Font.Bold = True
                    .HorizontalAlignment = Excel.Constants.xlCenter
                    .Interior.Color = VB.RGB(217, 217, 217)
                    .Interior.Pattern = Excel.XlPattern.xlPatternSolid
                    'Edge Lines
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).ColorIndex = 16
                End With

                ' R+5 is the first count row, level with the first edge.
                i_flCurrRow = i_flCurrRow + 1
                'Tyre %
                iSummaryCol = 15
                iCounter = 0

                ' iPos walks every tyre slot and names the source sheet 'Pos n'. The column only
                ' advances for active slots, so inactive slots leave no gap in the table.
                For iPos = 1 To fiMaxTyres
                    If farrAllTyres(iPos) Then
                        iCounter = iCounter + 1
                        With .Range(.Cells(i_flCurrRow, iSummaryCol), .Cells(i_flCurrRow + 9, iSummaryCol))
                            ' The first two active tyres are counted against the front band edges
                            ' (POS1). Every later tyre is counted against the rear edges (POS3).
                            ' The choice uses the count of active tyres, as the column does.
                            If iCounter < 3 Then
                                ' FREQUENCY is entered as one array over ten cells. Each cell
                                ' counts that tyre's <mode>_DATA readings above the previous edge
                                ' and at or below its own edge; the first cell counts everything
                                ' at or below the initial edge. The bins are cited through the
                                ' sheet name Summary, so the target sheet must carry that name.
                                .FormulaArray = "=FREQUENCY('Pos " & iPos & "'!" & i_sgMode & "_DATA,Summary!POS1_" & i_sgMode & "_RANGE)"
                            Else
                                .FormulaArray = "=FREQUENCY('Pos " & iPos & "'!" & i_sgMode & "_DATA,Summary!POS3_" & i_sgMode & "_RANGE)"
                            End If
                        End With

                        ' Front tyres take columns 15 and 16. The jump of three after the second
                        ' tyre skips blank column 17 and rear edge column 18, so rear tyres start
                        ' at column 19.
                        If iCounter = 2 Then
                            iSummaryCol = iSummaryCol + 3
                        Else
                            iSummaryCol = iSummaryCol + 1
                        End If
                    End If
                Next iPos

                'Set the borders for the data range
                With i_xlSheetSummary.Range(i_xlSheetSummary.Cells(i_flCurrRow - 1, 14), i_xlSheetSummary.Cells(i_flCurrRow + 9, 16))
                    'Edge Lines
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).ColorIndex = 16
                    .HorizontalAlignment = Excel.Constants.xlCenter
                End With

                'Position 2
                With i_xlSheetSummary.Range(i_xlSheetSummary.Cells(i_flCurrRow, 18), i_xlSheetSummary.Cells(i_flCurrRow + 9, 12 + i_iPosCount + 6 - 2))
                    'Edge Lines
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).ColorIndex = 16
                    .HorizontalAlignment = Excel.Constants.xlCenter
                End With
                ' R+15 is the sum row, with the share row below it.
                i_flCurrRow = i_flCurrRow + 10
                'Header
                iSummaryCol = 14
                With i_xlSheetSummary.Cells(i_flCurrRow, iSummaryCol)
                    ' The Symbol font draws the letter S as a capital sigma, labelling the row of
                    ' sums.
                    .Value = "S"
                    .Font.Name = "Symbol"
                    .Font.Bold = True
                    .HorizontalAlignment = Excel.Constants.xlCenter
                End With
                With i_xlSheetSummary.Cells(i_flCurrRow + 1, iSummaryCol)
                    .Value = "% of Total Batch"
                    .Font.Size = 8
                    .HorizontalAlignment = Excel.Constants.xlCenter
                    .VerticalAlignment = Excel.Constants.xlCenter
                End With

                iCounter = 0
                iSummaryCol = iSummaryCol + 1
                For iPos = 1 To fiMaxTyres
                    If farrAllTyres(iPos) Then
                        iCounter = iCounter + 1
                        ' Adds the ten count cells directly above, rows R+5..R+14.
                        .Range(.Cells(i_flCurrRow, iSummaryCol), .Cells(i_flCurrRow, iSummaryCol)).FormulaR1C1 = "=SUM(R[-10]C:R[-1]C)"
                        ' The name uses the tyre slot number, not the column. POS3_SUM_PRESSURE
                        ' therefore refers to slot 3 wherever that slot's column landed.
                        .Names.Add("POS" & iPos & "_SUM_" & i_sgMode, RefersTo:=.Range(.Cells(i_flCurrRow, iSummaryCol), .Cells(i_flCurrRow, iSummaryCol)))
                        With .Range(.Cells(i_flCurrRow + 1, iSummaryCol), .Cells(i_flCurrRow + 1, iSummaryCol))
                            ' The share is the tyre's binned total divided by its reading count,
                            ' or 0 when the count is zero, so it never divides by zero. Example:
                            ' 45 of 50 readings gives 90%.
                            .Formula = "=IF(POS" & iPos & "_NUMREADINGS=0,0,POS" & iPos & "_SUM_" & i_sgMode & " / POS" & iPos & "_NUMREADINGS)"
                            .Font.Size = 8
                            .VerticalAlignment = Excel.Constants.xlCenter
                        End With

                        ' After the second front tyre the column moves to 18, which receives the
                        ' rear sigma label. The increment below then lands on 19, matching the
                        ' count columns above.
                        If iCounter = 2 Then
                            iSummaryCol = iSummaryCol + 2
                            With i_xlSheetSummary.Cells(i_flCurrRow, iSummaryCol)
                                .Value = "S"
                                .Font.Name = "Symbol"
                                .Font.Bold = True
                                .HorizontalAlignment = Excel.Constants.xlCenter
                            End With
                            With i_xlSheetSummary.Cells(i_flCurrRow + 1, iSummaryCol)
                                .Value = "% of Total Batch"
                                .Font.Size = 8
                                .HorizontalAlignment = Excel.Constants.xlCenter
                                .VerticalAlignment = Excel.Constants.xlCenter
                            End With
                        End If
                        iSummaryCol = iSummaryCol + 1
                    End If
                Next iPos

                iSummaryCol = 14
                ' The name joins the two front share cells with the rear ones, from column 19 to
                ' 14+5+i_iPosCount−3. With 6 positions that is columns 19..22.
                i_xlSheetSummary.Names.Add(i_sgMode & "_PCT_OF_TOT_BATCH", RefersTo:=fxlApp.Union(i_xlSheetSummary.Range(i_xlSheetSummary.Cells(i_flCurrRow + 1, iSummaryCol + 1), i_xlSheetSummary.Cells(i_flCurrRow + 1, iSummaryCol + 2)),
                                                     i_xlSheetSummary.Range(i_xlSheetSummary.Cells(i_flCurrRow + 1, iSummaryCol + 5), i_xlSheetSummary.Cells(i_flCurrRow + 1, iSummaryCol + 5 + i_iPosCount - 3))))
                With .Range(i_sgMode & "_PCT_OF_TOT_BATCH")
                    .HorizontalAlignment = Excel.Constants.xlCenter
                    .Style = "Percent"
                End With

                'Now do the empty summary borders
                With i_xlSheetSummary.Range(i_xlSheetSummary.Cells(i_flCurrRow, 14), i_xlSheetSummary.Cells(i_flCurrRow, 16))
                    'Edge Lines
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).ColorIndex = 16
                    .HorizontalAlignment = Excel.Constants.xlCenter
                End With

                'Position 2
                With i_xlSheetSummary.Range(i_xlSheetSummary.Cells(i_flCurrRow, 18), i_xlSheetSummary.Cells(i_flCurrRow, 12 + i_iPosCount + 6 - 2))
                    'Edge Lines
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).ColorIndex = 16
                    .HorizontalAlignment = Excel.Constants.xlCenter
                End With
            End With

        Else
            'SUMMARY MODE---------------------------------------------------------------------------------------------------------------------
            iSummaryCol = 14
            With i_xlSheetSummary
                o_lTitleRow = i_flCurrRow
                sChartTitle = "Pressure Set/Max/Min Summary"

                i_flCurrRow = i_flCurrRow + 1
                ' Remembers R+1 so the chart ranges can be built from the header row after the
                ' block is written.
                lSummaryChartDataRow = i_flCurrRow
                ' Nothing is passed for both title cells, so sTitle is never set in this mode and
                ' the final title writes do nothing.
                MelteFenMods_PosHeaders(i_xlSheetSummary, i_flCurrRow, iSummaryCol, i_iPosCount, Nothing, Nothing)

                i_flCurrRow = i_flCurrRow + 1
                'Position 1
                .Cells(i_flCurrRow, iSummaryCol).Value = "Average"
                .Cells(i_flCurrRow + 1, iSummaryCol).Value = "Minimum"
                .Cells(i_flCurrRow + 2, iSummaryCol).Value = "Maximum"
                With i_xlSheetSummary.Range(i_xlSheetSummary.Cells(i_flCurrRow - 1, iSummaryCol), i_xlSheetSummary.Cells(i_flCurrRow + 2, iSummaryCol))
                    .Font.Bold = True
                    .HorizontalAlignment = Excel.Constants.xlCenter
                    .Interior.Color = VB.RGB(217, 217, 217)
                    .Interior.Pattern = Excel.XlPattern.xlPatternSolid
                    'Edge Lines
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).ColorIndex = 16
                End With

                ' Repeats the three labels in column 18 for the rear group.
                .Cells(i_flCurrRow, iSummaryCol + 4).Value = "Average"
                .Cells(i_flCurrRow + 1, iSummaryCol + 4).Value = "Minimum"
                .Cells(i_flCurrRow + 2, iSummaryCol + 4).Value = "Maximum"
                With i_xlSheetSummary.Range(i_xlSheetSummary.Cells(i_flCurrRow - 1, iSummaryCol + 4), i_xlSheetSummary.Cells(i_flCurrRow + 2, iSummaryCol + 4))
                    .Font.Bold = True
                    .HorizontalAlignment = Excel.Constants.xlCenter
                    .Interior.Color = VB.RGB(217, 217, 217)
                    .Interior.Pattern = Excel.XlPattern.xlPatternSolid
                    'Edge Lines
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).ColorIndex = 16
                End With

                ' There is one pass per statistic row. sMode picks the named cell suffix (AVERAGE,
                ' MIN or MAX) read from each tyre's sheet, and only the average is given the
                ' whole-number format.
                For iLoopCount = 0 To 2
                    If iLoopCount = 0 Then
                        sMode = "AVERAGE"
                        sFormat = "0"
                    ElseIf iLoopCount = 1 Then
                        sMode = "MIN"
                        sFormat = ""
                    Else
                        sMode = "MAX"
                        sFormat = ""
                    End If

                    iCounter = 0
                    iSummaryCol = 15
                    ' The same column walk as the count table: front tyres in 15 and 16, then rear
                    ' tyres from 19.
                    For iPos = 1 To fiMaxTyres
                        If farrAllTyres(iPos) Then
                            iCounter = iCounter + 1
                            ' IFERROR shows 0 when the tyre sheet or its named cell cannot be
                            ' evaluated.
                            .Cells(i_flCurrRow + iLoopCount, iSummaryCol).Formula = "=IFERROR('Pos " & iPos & "'!" & sMode & "_PRESSURE, 0)"
                            .Cells(i_flCurrRow + iLoopCount, iSummaryCol).NumberFormat = sFormat
                            If iCounter = 2 Then
                                iSummaryCol = iSummaryCol + 3
                            Else
                                iSummaryCol = iSummaryCol + 1
                            End If
                        End If
                    Next

                Next iLoopCount
                'Set the borders for the data range
                'Position 1-----------------------------------
                With i_xlSheetSummary.Range(i_xlSheetSummary.Cells(i_flCurrRow - 1, 14), i_xlSheetSummary.Cells(i_flCurrRow + 2, 16))
                    'Edge Lines
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).ColorIndex = 16
                    .HorizontalAlignment = Excel.Constants.xlCenter
                End With
                'Position 2
                With i_xlSheetSummary.Range(i_xlSheetSummary.Cells(i_flCurrRow - 1, 18), i_xlSheetSummary.Cells(i_flCurrRow + 2, 12 + i_iPosCount + 6 - 2))
                    'Edge Lines
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeLeft).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeRight).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeTop).ColorIndex = 16
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.XlLineStyle.xlContinuous
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlThin
                    .Borders(Excel.XlBordersIndex.xlEdgeBottom).ColorIndex = 16
                    .HorizontalAlignment = Excel.Constants.xlCenter
                End With

                ' Skips one blank row, so Reference sits at R+6.
                i_flCurrRow = i_flCurrRow + 4
                'Create Reference row
                With .Cells(i_flCurrRow, 14)
                    .Value = "Reference"
                    .Interior.Color = VB.RGB(146, 208, 80)
                    .HorizontalAlignment = Excel.Constants.xlCenter
                End With
                iCounter = 0
                iSummaryCol = 15
                For iPos = 1 To fiMaxTyres
                    If farrAllTyres(iPos) Then
                        iCounter = iCounter + 1
                        ' Each tyre's reference value comes from the name POSn_REFPRESSURE, keyed
                        ' by slot number, with 0 on error.
                        .Cells(i_flCurrRow, iSummaryCol).Formula = "=IFERROR(POS" & iPos & "_REFPRESSURE, 0)"
                        .Cells(i_flCurrRow, iSummaryCol).HorizontalAlignment = Excel.Constants.xlCenter
                        If iCounter = 2 Then
                            iSummaryCol = iSummaryCol + 3
                        Else
                            iSummaryCol = iSummaryCol + 1
                        End If
                    End If
                Next iPos

                'Create cold row
                With .Cells(i_flCurrRow + 1, 14)
                    .Value = "Cold"
                    .Interior.Color = VB.RGB(0, 176, 240)
                    .HorizontalAlignment = Excel.Constants.xlCenter
                End With
                ' Cold cells start at 0 across the same tyre columns, front 15..16 and rear
                ' 19..16+i_iPosCount. They are values, not formulas.
                With i_xlSheetSummary.Range(i_xlSheetSummary.Cells(i_flCurrRow + 1, 15), i_xlSheetSummary.Cells(i_flCurrRow + 1, 16))
                    .Value = 0
                    .HorizontalAlignment = Excel.Constants.xlCenter
                End With
                With i_xlSheetSummary.Range(i_xlSheetSummary.Cells(i_flCurrRow + 1, 19), i_xlSheetSummary.Cells(i_flCurrRow + 1, 19 + i_iPosCount - 2 - 1))
                    .Value = 0
                    .HorizontalAlignment = Excel.Constants.xlCenter
                End With

                i_flCurrRow = i_flCurrRow + 2
                iSummaryCol = 14
                With .Cells(i_flCurrRow, iSummaryCol)
                    .Value = "∆ PSI"
                    .HorizontalAlignment = Excel.Constants.xlCenter
                End With
                With fxlApp.Union(i_xlSheetSummary.Range(i_xlSheetSummary.Cells(i_flCurrRow, iSummaryCol + 1), i_xlSheetSummary.Cells(i_flCurrRow, iSummaryCol + 2)),
                                  i_xlSheetSummary.Range(i_xlSheetSummary.Cells(i_flCurrRow, iSummaryCol + 5), i_xlSheetSummary.Cells(i_flCurrRow, iSummaryCol + 5 + i_iPosCount - 3)))
                    ' Four rows up is Maximum (R+4) and five rows up is Minimum (R+3), so each
                    ' cell shows the spread. Example: 36 − 31 = 5.
                    .FormulaR1C1 = "=R[-4]C - R[-5]C"
                    .HorizontalAlignment = Excel.Constants.xlCenter
                End With
                'Create Max vs cold ----------------------------------------------------------------------------------------------------------------------------------------
                i_flCurrRow = i_flCurrRow + 2
                With .Cells(i_flCurrRow, iSummaryCol)
                    .Value = "Max vs Cold"
                    .HorizontalAlignment = Excel.Constants.xlCenter
                    With .Interior
                        .Pattern = Excel.XlPattern.xlPatternLinearGradient
                        .Gradient.Degree = 0
                        .Gradient.ColorStops.Clear()
                        With .Gradient.ColorStops.Add(0)
                            .Color = VB.RGB(255, 0, 0)
                            .TintAndShade = 0
                        End With
                        With .Gradient.ColorStops.Add(1)
                            .Color = VB.RGB(0, 176, 240)
                            .TintAndShade = 0
                        End With
                    End With
                End With

                ' The name covers the same front and rear tyre columns as the other derived rows.
                ' The Range lookup below then writes the formula into all of them at once.
                i_xlSheetSummary.Names.Add("MAXvCOLD", RefersTo:=fxlApp.Union(i_xlSheetSummary.Range(i_xlSheetSummary.Cells(i_flCurrRow, iSummaryCol + 1), i_xlSheetSummary.Cells(i_flCurrRow, iSummaryCol + 2)),
                                                 i_xlSheetSummary.Range(i_xlSheetSummary.Cells(i_flCurrRow, iSummaryCol + 5), i_xlSheetSummary.Cells(i_flCurrRow, iSummaryCol + 5 + i_iPosCount - 3))))

                With i_xlSheetSummary.Range("MAXvCOLD")
                    ' Three rows up is Cold (R+7) and six rows up is Maximum (R+4). The cell stays
                    ' blank while Cold is 0, which holds until cold values are typed in. Example:
                    ' 36 / 32 shows 112.5%.
                    .FormulaR1C1 = "=IF(R[-3]C=0,"""",R[-6]C / R[-3]C)"
                    .HorizontalAlignment = Excel.Constants.xlCenter
                    .Style = "Percent"
                End With
                'Create Max vs ref ----------------------------------------------------------------------------------------------------------------------------------------
                i_flCurrRow = i_flCurrRow + 2
                With .Cells(i_flCurrRow, iSummaryCol)
                    .Value = "Max vs Ref"
                    .HorizontalAlignment = Excel.Constants.xlCenter
                    With .Interior
                        .Pattern = Excel.XlPattern.xlPatternLinearGradient
                        .Gradient.Degree = 0
                        .Gradient.ColorStops.Clear()
                        With .Gradient.ColorStops.Add(0)
                            .Color = VB.RGB(255, 0, 0)
                            .TintAndShade = 0
                        End With
                        With .Gradient.ColorStops.Add(1)
                            .Color = VB.RGB(146, 208, 80)
                            .TintAndShade = 0
                        End With
                    End With
                End With

                ' Same union as MAXvCOLD, two rows lower at R+12.
                i_xlSheetSummary.Names.Add("MAXvREF", RefersTo:=fxlApp.Union(i_xlSheetSummary.Range(i_xlSheetSummary.Cells(i_flCurrRow, iSummaryCol + 1), i_xlSheetSummary.Cells(i_flCurrRow, iSummaryCol + 2)),
                                                 i_xlSheetSummary.Range(i_xlSheetSummary.Cells(i_flCurrRow, iSummaryCol + 5), i_xlSheetSummary.Cells(i_flCurrRow, iSummaryCol + 5 + i_iPosCount - 3))))
                With i_xlSheetSummary.Range("MAXvREF")
                    ' Six rows up is Reference (R+6) and eight rows up is Maximum (R+4). The cell
                    ' is blank when Reference is 0. Example: 36 / 34 shows about 105.9%.
                    .FormulaR1C1 = "=IF(R[-6]C=0,"""",R[-8]C / R[-6]C)"
                    .HorizontalAlignment = Excel.Constants.xlCenter
                    .Style = "Percent"
                End With
            End With

            'Define the start of the chart
            xlFrontStats = i_xlSheetSummary.Range(i_xlSheetSummary.Cells(lSummaryChartDataRow, 14), i_xlSheetSummary.Cells(lSummaryChartDataRow + 3, 16))

            xlFrontRefCold = i_xlSheetSummary.Range(i_xlSheetSummary.Cells(lSummaryChartDataRow + 5, 14), i_xlSheetSummary.Cells(lSummaryChartDataRow + 5 + 1, 16))
            ' The rear parts start at column 19, so the rear labels in column 18 are not part of
            ' the chart data.
            xlRearStats = i_xlSheetSummary.Range(i_xlSheetSummary.Cells(lSummaryChartDataRow, 19), i_xlSheetSummary.Cells(lSummaryChartDataRow + 3, 12 + i_iPosCount + 6 - 2))
            xlRearRefCold = i_xlSheetSummary.Range(i_xlSheetSummary.Cells(lSummaryChartDataRow + 5, 19), i_xlSheetSummary.Cells(lSummaryChartDataRow + 5 + 1, 12 + i_iPosCount + 6 - 2))

            ' In this branch the mode is SUMMARY, so the name is SUMMARY_CHARTDATA. The four
            ' pieces are joined with Union and charted by rows below.
            i_xlSheetSummary.Names.Add(i_sgMode & "_CHARTDATA", RefersTo:=fxlApp.Union(xlFrontStats, xlFrontRefCold, xlRearStats, xlRearRefCold))
        End If

        ' Charts start level with the block's title row and span 16 rows, R..R+15.
        lChartTop = fxlSheet_Summary.Range(fxlSheet_Summary.Cells(o_lTitleRow, 1), fxlSheet_Summary.Cells(o_lTitleRow, 1)).Top
        lSummaryChartHeight = fxlSheet_Summary.Range(fxlSheet_Summary.Cells(o_lTitleRow, 1), fxlSheet_Summary.Cells(o_lTitleRow + 15, 1)).Height

        'Create the PRESSURE CHART
        If i_sgMode <> "SUMMARY" Then
            ' The front chart is six columns wide, starting at iChartRangeCol. The rear chart
            ' starts seven columns further right and is eight columns wide.
            lChartLeft = fxlSheet_Summary.Range(fxlSheet_Summary.Cells(1, iChartRangeCol), fxlSheet_Summary.Cells(1, iChartRangeCol)).Left
            iChartWidth = fxlSheet_Summary.Range(fxlSheet_Summary.Cells(1, iChartRangeCol), fxlSheet_Summary.Cells(1, iChartRangeCol + 5)).Width

            ' Only the front chart gets a colour map. The rear chart is created with Nothing for
            ' every map.
            dctColourMap = New Dictionary(Of String, Integer)()
            dctColourMap.Add("Pos 1", VB.RGB(0, 176, 90))
            dctColourMap.Add("Pos 2", VB.RGB(255, 0, 0))

            ' The data is plotted by columns, so each column of the named range forms one series.
            MelteFenMods_CreateChart("POS1_" & i_sgMode & "_CHARTDATA", sChartTitle & " Front", lChartTop, lChartLeft,
                                     lSummaryChartHeight, iChartWidth, Excel.XlRowCol.xlColumns, dctColourMap, Nothing, Nothing, Nothing)

            lChartLeft = fxlSheet_Summary.Range(fxlSheet_Summary.Cells(1, iChartRangeCol + 7), fxlSheet_Summary.Cells(1, iChartRangeCol + 7)).Left
            iChartWidth = fxlSheet_Summary.Range(fxlSheet_Summary.Cells(1, iChartRangeCol + 7), fxlSheet_Summary.Cells(1, iChartRangeCol + 7 + 7)).Width

            MelteFenMods_CreateChart("POS3_" & i_sgMode & "_CHARTDATA", sChartTitle & " Rear", lChartTop, lChartLeft,
                                     lSummaryChartHeight, iChartWidth, Excel.XlRowCol.xlColumns, Nothing, Nothing, Nothing, Nothing)
        Else
            ' The SUMMARY chart spans seven columns. It is plotted by rows, so each labelled row
            ' (Average, Minimum, Maximum, Reference, Cold) is a series, and those labels are the
            ' keys of the colour map.
            lChartLeft = fxlSheet_Summary.Range(fxlSheet_Summary.Cells(1, iChartRangeCol), fxlSheet_Summary.Cells(1, iChartRangeCol)).Left
            iChartWidth = fxlSheet_Summary.Range(fxlSheet_Summary.Cells(1, iChartRangeCol), fxlSheet_Summary.Cells(1, iChartRangeCol + 6)).Width
            dctColourMap = New Dictionary(Of String, Integer)()
            dctColourMap.Add("Maximum", VB.RGB(255, 0, 0))
            dctColourMap.Add("Minimum", VB.RGB(255, 192, 0))
            dctColourMap.Add("Average", VB.RGB(255, 255, 0))
            dctColourMap.Add("Reference", VB.RGB(0, 176, 90))
            dctColourMap.Add("Cold", VB.RGB(0, 176, 240))

            MelteFenMods_CreateChart(i_sgMode & "_CHARTDATA", sChartTitle, lChartTop, lChartLeft,
                                     lSummaryChartHeight, iChartWidth, Excel.XlRowCol.xlRows, dctColourMap, Nothing, Nothing, Nothing)

            'Create the WARNING and RF chart for reporting
            sChartTitle = "Warning and RF Summary"
            ' The second chart starts eight columns right of the first, leaving one column between
            ' them.
            lChartLeft = fxlSheet_Summary.Range(fxlSheet_Summary.Cells(1, iChartRangeCol + 8), fxlSheet_Summary.Cells(1, iChartRangeCol + 8)).Left
            iChartWidth = fxlSheet_Summary.Range(fxlSheet_Summary.Cells(1, iChartRangeCol + 8), fxlSheet_Summary.Cells(1, iChartRangeCol + 8 + 6)).Width

            ' The three maps are keyed by the same series names, "# Warnings" and "Avg RF", so a
            ' renamed series must change in all of them. The axis groups tie each series to a value
            ' axis title in dctValueAxisTitles.
            dctSeriesNames = New Dictionary(Of String, String)
            dctSeriesNames.Add("# Warnings", "Warnings")
            dctSeriesNames.Add("Avg RF", "RF Signal")

            dctSeriesAxisGroup = New Dictionary(Of String, Integer)
            dctSeriesAxisGroup.Add("# Warnings", Excel.XlAxisGroup.xlPrimary)
            dctSeriesAxisGroup.Add("Avg RF", Excel.XlAxisGroup.xlSecondary)

            dctValueAxisTitles = New Dictionary(Of Integer, String)
            dctValueAxisTitles.Add(Excel.XlAxisGroup.xlPrimary, "Warning Count")
            dctValueAxisTitles.Add(Excel.XlAxisGroup.xlSecondary, "RF Strength")

            dctColourMap = New Dictionary(Of String, Integer)
            dctColourMap.Add("# Warnings", VB.RGB(255, 0, 0))
            dctColourMap.Add("Avg RF", VB.RGB(0, 176, 90))

            ' This call expects the name WARNINGS_AND_RF_CHARTDATA to exist already, because this
            ' method never defines it. Series are renamed, split across the primary and secondary
            ' axes and coloured using the maps above.
            MelteFenMods_CreateChart("WARNINGS_AND_RF_CHARTDATA", sChartTitle, lChartTop, lChartLeft,
                                     lSummaryChartHeight, iChartWidth, Excel.XlRowCol.xlColumns, dctColourMap, dctSeriesNames, dctSeriesAxisGroup, dctValueAxisTitles)
        End If

        ' The title cells returned by MelteFenMods_PosHeaders receive "Pressure" or "Variance"
        ' once the block and its charts are in place.
        If Not xlPos1Title Is Nothing Then xlPos1Title.Value = sTitle
        If Not xlPos3Title Is Nothing Then xlPos3Title.Value = sTitle

        ' Leaves two blank rows before the next block. The non-summary layout ends at R+15, giving
        ' R+18; the summary layout ends at R+12, giving R+15.
        i_flCurrRow = i_flCurrRow + 3
        Exit Sub
ErrorHandler:
        ' The failure is reported under this method's name and the method returns. Anything
        ' written before the error stays on the sheet.
        gnErrWhere("MelteFenMods_SummarySheet()", Nothing, "")
        Exit Sub
        Resume
#Enable Warning BC42030 ' Variable 'xlPos1Title' is passed by reference before it has been assigned a value. A null reference exception could result at runtime.
#Enable Warning BC42030 ' Variable 'xlPos3Title' is passed by reference before it has been assigned a value. A null reference exception could result at runtime.
    End Sub


End Class
