' Builds and styles charts and header rows on the summary worksheet through Excel interop, and
' reads which tyre positions are active from a file. doTyres reads a five-byte bitmask from the
' stream, lists the active position numbers in farrPositionIDs and sets their flags in
' farrAllTyres. MelteFenMods_PosHeaders relies on those flags to lay out one header cell per
' active position. MelteFenMods_CreateChart plots a named range of fxlSheet_Summary and applies
' optional per-series colours, axis groups, axis titles and names. FormatColumnTitles and
' FormatColumnBorders give title and data ranges the same grey thin-border look, and StrPad pads
' or truncates text; all routines but StrPad report failures through gnErrWhere.
Imports System.IO

Imports Microsoft.VisualBasic.Compatibility

Imports Microsoft.Office.Interop

Partial Friend Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Creates a line chart on fxlSheet_Summary from a named range. ChartObjects.Add takes left,
    ''' top, width, height, so the arguments are passed in that order rather than the parameter
    ''' order.
    ''' </summary>
    Public Sub MelteFenMods_CreateChart(ByVal i_sgDataRangeName As String, ByVal i_sgChartTitle As String, ByVal i_lChartTop As Long, ByVal i_lChartLeft As Long, ByVal i_lChartHeight As Long, ByVal i_sChartWidth As Single, ByVal i_oPlotBy As Excel.XlRowCol, Optional ByVal i_colSeriesColours As Dictionary(Of String, Integer) = Nothing, Optional ByVal i_colSeriesNames As Dictionary(Of String, String) = Nothing, Optional ByVal i_colSeriesAxisGroup As Dictionary(Of String, Integer) = Nothing, Optional ByVal i_colValueAxisTitles As Dictionary(Of Integer, String) = Nothing)

        Dim xlChart As Excel.Chart
        Dim xlBorder As Excel.Border
        Dim xlInterior As Excel.Interior
        Dim xlSeries As Excel.Series

        ' Any failure after the chart object has been added logs through gnErrWhere and exits, so
        ' a partly styled chart stays on the sheet.
        On Error GoTo MelteFenMods_CreateChart_ERROR

        With fxlSheet_Summary
            .Select()

            With .ChartObjects.Add(i_lChartLeft, i_lChartTop, i_sChartWidth, i_lChartHeight)
                xlChart = .Chart
            End With
        End With
        With xlChart
            .HasLegend = True
            .Legend.Position = Excel.XlLegendPosition.xlLegendPositionBottom

            '''
            ' *1* make SURE that data name is in form   "Summary!Cond_PressstoPlotPeakAve" WITH Summary SHEET first else SetSourceData will get confused re ordering.
            '''
            .SetSourceData(fxlSheet_Summary.Range(i_sgDataRangeName), i_oPlotBy)

            'Chart line type
            .ChartType = Excel.XlChartType.xlLine

            'Titles
            .HasTitle = True
            With .ChartTitle
                With .Font
                    .Color = RGB(86, 86, 86)
                    .Size = 15
                End With
                .Text = i_sgChartTitle
            End With

            'Border
            .ChartArea.AutoScaleFont = False
            .ChartArea.Border.ColorIndex = 48

            ' Axis-title and tick-label tweaks are best effort: errors here, such as a missing
            ' axis, are ignored until the jump to the error label is restored just below.
            On Error Resume Next
            .Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary).HasTitle = False
            .Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary).HasTitle = False

            .Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary).ticklabels.autoscalefont = False
            .Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary).ticklabels.font.size = 8

            On Error GoTo MelteFenMods_CreateChart_ERROR

            'plot area bdr
            xlBorder = .PlotArea.Border

            xlBorder.ColorIndex = 48
            xlBorder.Weight = Excel.XlBorderWeight.xlThin
            xlBorder.LineStyle = Excel.XlLineStyle.xlContinuous

            xlBorder = Nothing

            'Shading
            xlInterior = .PlotArea.Interior

            xlInterior.ColorIndex = 43
            xlInterior.PatternColorIndex = 1
            xlInterior.Pattern = Excel.XlPattern.xlPatternSolid

            xlInterior = Nothing

            With .PlotArea
                .Fill.Visible = True
                .Fill.ForeColor.SchemeColor = 2
                .Fill.BackColor.SchemeColor = 15

                ' Only when fsgXLVersion is below 12.0 is the plot area pinned to a fixed top and
                ' height; otherwise Excel's own layout is kept.
                If fsgXLVersion < 12.0 Then
                    'forcing to 260 is too wide for default chartobj
                    .Top = 20
                    .Height = 175
                End If
            End With

            With .ChartArea
                .Fill.Visible = True
                .Fill.ForeColor.SchemeColor = 2
                .Fill.BackColor.SchemeColor = 15
            End With

            .Axes(Excel.XlAxisType.xlCategory, Excel.XlAxisGroup.xlPrimary).TickLabels.Orientation = 45

            'series line weight
            For Each xlSeries In .SeriesCollection
                xlSeries.Format.Line.Weight = 2.25
            Next

            'scalable temp as default
            If .Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary).MinimumScale < 0 Then
                .Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary).MinimumScaleIsAuto = False
                .Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary).MinimumScale = 0
            End If

            'test/set serie colour
            'test/set serie axis group
            'test/set serie axis titles
            'test/set serie names
            If Not i_colSeriesColours Is Nothing Then
                If i_colSeriesColours.Count > 0 Then

                    For Each ColName As KeyValuePair(Of String, Integer) In i_colSeriesColours
                        With .SeriesCollection(ColName.Key)
                            .Format.Line.ForeColor.RGB = ColName.Value
                        End With
                    Next ColName


                End If
            End If

            ' Values are XlAxisGroup numbers (1 primary, 2 secondary). This runs before the axis
            ' titles because the secondary value axis only exists once a series has been moved
            ' onto it.
            If Not i_colSeriesAxisGroup Is Nothing Then
                If i_colSeriesAxisGroup.Count > 0 Then

                    For Each ColName As KeyValuePair(Of String, Integer) In i_colSeriesAxisGroup
                        'AxisGroup
                        With .SeriesCollection(ColName.Key)
                            .AxisGroup = ColName.Value
                        End With
                    Next ColName


                End If
            End If


            ' Keys are axis groups. A Nothing or empty title leaves that axis without a title,
            ' which was switched off for the primary axis above.
            If Not i_colValueAxisTitles Is Nothing Then
                If i_colValueAxisTitles.Count > 0 Then

                    For Each ColName As KeyValuePair(Of Integer, String) In i_colValueAxisTitles
                        With .Axes(Excel.XlAxisType.xlValue, ColName.Key)
                            If Not ColName.Value Is Nothing AndAlso ColName.Value.Length > 0 Then
                                .HasTitle = True
                                .AxisTitle.Characters.Text = ColName.Value
                            End If
                        End With
                    Next ColName


                End If
            End If
            ' Runs last so the colour and axis-group lookups by original name still match. Every
            ' current series name must be a key; otherwise the lookup throws and the handler
            ' exits, leaving later series unrenamed.
            If Not i_colSeriesNames Is Nothing Then
                If i_colSeriesNames.Count > 0 Then

                    For Each xlSeries In .SeriesCollection
                        xlSeries.Name = i_colSeriesNames(xlSeries.Name)
                    Next
                End If
            End If

        End With

        Exit Sub

MelteFenMods_CreateChart_ERROR:

        Call gnErrWhere("MelteFenMods_CreateChart()", Nothing, "")
        Exit Sub


    End Sub

    ' setup headers incl for tyre tables, cols hiding, colouring, merging..
    Public Sub MelteFenMods_PosHeaders(ByRef i_xlSheetSummary As Excel.Worksheet, ByRef i_flCurrRow As Long, ByRef i_iCurrCol As Short, ByVal i_iPosCount As Short, Optional ByRef o_rDataTableTopLeftCellRear As Excel.Range = Nothing, Optional ByRef o_rDataTableTopLeftCellFront As Excel.Range = Nothing)
        Dim xlRange As Excel.Range
        Dim i As Integer
        Dim j As Short

        On Error GoTo MelteFenMods_PosHeaders_Error

        With i_xlSheetSummary
            ' The range is i_iPosCount + 3 cells wide. With 4 active positions the cells are: 1
            ' rear anchor, 2–3 rear headers, 4 gap, 5 front anchor, 6–7 front headers.
            xlRange = .Range(.Cells(i_flCurrRow, i_iCurrCol), .Cells(i_flCurrRow, i_iCurrCol + i_iPosCount + 2))
            j = 0
            Dim iActiveCount As Short = 0
            For i = 1 To fiMaxTyres Step 1
                If farrAllTyres(i) Then
                    j += 1
                    iActiveCount += 1
                    ' Trace for four active tyres: the first gives j=1 (rear anchor), then header
                    ' at 2; the second gives header at 3; the third gives j=4 (gap), 5 (front
                    ' anchor), then header at 6; the fourth gives header at 7.
                    Select Case iActiveCount
                        Case 1
                            ' The output reference is replaced only if the caller passed a
                            ' non-Nothing range, so passing Nothing means nothing is returned.
                            If Not o_rDataTableTopLeftCellRear Is Nothing Then
                                o_rDataTableTopLeftCellRear = xlRange.Cells(1, j)
                            End If
                            j += 1
                        Case 3
                            j += 1
                            'setup 1st front left diff tyre position cell ref
                            If Not o_rDataTableTopLeftCellFront Is Nothing Then
                                o_rDataTableTopLeftCellFront = xlRange.Cells(1, j)
                            End If
                            j += 1
                    End Select
                    ' CELL("filename") on the Pos sheet gives the full path ending in
                    ' "]sheetname"; MID after "]" leaves the sheet name. If that lookup fails,
                    ' IFERROR shows the literal "Pos n".
                    xlRange.Cells(1, j).Formula = "=IFERROR(MID(CELL(""filename"",'Pos " & i & "'!$A$1),FIND(""]"",CELL(""filename"",'Pos " & i & "'!$A$1))+1,255), ""Pos " & i & """)"

                    'this will make the validation dropdown referer expression use the name, not a cell ref
                    xlRange.Cells(1, j).Name = "SERIES" & i & "_NAME"
                    xlRange.HorizontalAlignment = Excel.Constants.xlCenter
                End If 'pos active
            Next i
            xlRange.Font.Bold = True
            xlRange.Interior.Color = RGB(217, 217, 217)  'light grey column heading back
            xlRange.Interior.Pattern = Excel.XlPattern.xlPatternSolid

            'light grey borders
            xlRange.Borders(Excel.XlBordersIndex.xlEdgeLeft).LineStyle = Excel.XlLineStyle.xlContinuous
            xlRange.Borders(Excel.XlBordersIndex.xlEdgeLeft).Weight = Excel.XlBorderWeight.xlThin
            xlRange.Borders(Excel.XlBordersIndex.xlEdgeLeft).ColorIndex = 16
            xlRange.Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
            xlRange.Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlThin
            xlRange.Borders(Excel.XlBordersIndex.xlEdgeRight).ColorIndex = 16
            xlRange.Borders(Excel.XlBordersIndex.xlEdgeTop).LineStyle = Excel.XlLineStyle.xlContinuous
            xlRange.Borders(Excel.XlBordersIndex.xlEdgeTop).Weight = Excel.XlBorderWeight.xlThin
            xlRange.Borders(Excel.XlBordersIndex.xlEdgeTop).ColorIndex = 16
            xlRange.Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.XlLineStyle.xlContinuous
            xlRange.Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlThin
            xlRange.Borders(Excel.XlBordersIndex.xlEdgeBottom).ColorIndex = 16
            xlRange = Nothing

            ' Column 17 of the header row loses its top and bottom borders and fill whatever
            ' i_iCurrCol is. This comes after the range formatting, so it overrides it where the
            ' two overlap.
            .Cells(i_flCurrRow, 17).Borders(Excel.XlBordersIndex.xlEdgeTop).LineStyle = Excel.Constants.xlNone
            .Cells(i_flCurrRow, 17).Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.Constants.xlNone
            .Cells(i_flCurrRow, 17).Interior.Pattern = Excel.Constants.xlNone
        End With
        Exit Sub

MelteFenMods_PosHeaders_Error:

        Call gnErrWhere("MelteFenMods_PosHeaders()", Nothing, "")
    End Sub

    ''' <summary>
    ''' Styles a data block: 9pt text, thin grey (ColorIndex 16) left, inner vertical, right and
    ''' bottom lines. There is no top edge and no inner horizontal lines, so rows read as continuous
    ''' columns beneath a title row.
    ''' </summary>
    Public Sub FormatColumnBorders(ByVal i_xlRange As Excel.Range, Optional ByVal i_arrValues As Object = Nothing)
        Dim xlRange As Excel.Range

        On Error GoTo FormatColumnBorders_Error

        xlRange = i_xlRange
        xlRange.Font.Size = 9
        ' Row heights are refitted after the font change so they match the 9pt text.
        xlRange.Rows.AutoFit()
        xlRange.Borders(Excel.XlBordersIndex.xlEdgeLeft).LineStyle = Excel.XlLineStyle.xlContinuous
        xlRange.Borders(Excel.XlBordersIndex.xlEdgeLeft).Weight = Excel.XlBorderWeight.xlThin
        xlRange.Borders(Excel.XlBordersIndex.xlEdgeLeft).ColorIndex = 16
        xlRange.Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = Excel.XlLineStyle.xlContinuous
        xlRange.Borders(Excel.XlBordersIndex.xlInsideVertical).Weight = Excel.XlBorderWeight.xlThin
        xlRange.Borders(Excel.XlBordersIndex.xlInsideVertical).ColorIndex = 16
        xlRange.Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
        xlRange.Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlThin
        xlRange.Borders(Excel.XlBordersIndex.xlEdgeRight).ColorIndex = 16
        xlRange.Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.XlLineStyle.xlContinuous
        xlRange.Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlThin
        xlRange.Borders(Excel.XlBordersIndex.xlEdgeBottom).ColorIndex = 16
        xlRange = Nothing
        Exit Sub

FormatColumnBorders_Error:

        Call gnErrWhere("FormatColumnBorders()", Nothing, "")
    End Sub

    Public Sub FormatColumnTitles(ByVal i_xlRange As Excel.Range, Optional ByVal i_arrValues As Object = Nothing)
        Dim xlRange As Excel.Range

        On Error GoTo FormatColumnTitles_Error

        xlRange = i_xlRange
        If Not i_arrValues Is Nothing Then
            ' The supplied array is written cell-for-cell into the range before formatting.
            xlRange.Value = i_arrValues
        End If
        xlRange.RowHeight = 20
        xlRange.HorizontalAlignment = Excel.Constants.xlCenter
        xlRange.VerticalAlignment = Excel.Constants.xlCenter
        xlRange.Font.Size = 9
        xlRange.Font.Bold = True
        ' Using Borders without an index sets every edge and inside line at once, unlike the
        ' per-edge setup in FormatColumnBorders.
        xlRange.Borders.LineStyle = Excel.XlLineStyle.xlContinuous
        xlRange.Borders.Weight = Excel.XlBorderWeight.xlThin
        xlRange.Borders.ColorIndex = 16
        xlRange.Interior.Color = RGB(217, 217, 217)  'light grey column heading back
        xlRange.Interior.Pattern = Excel.XlPattern.xlPatternSolid
        xlRange = Nothing

        Exit Sub

FormatColumnTitles_Error:

        Call gnErrWhere("FormatColumnTitles()", Nothing, "")
    End Sub

    ''' <summary>
    ''' Pads or truncates text. For example ("7","0",3,True) gives "007", ("7","0",3,False) gives
    ''' "700" and ("12345","0",3,_) gives "123".
    ''' </summary>
    Public Function StrPad(ByRef i_sgStr As String, ByRef i_sgPadstr As String, ByRef i_iLen As Short, ByRef i_bLeftPad As Boolean) As String
        'input		variables
        '				-			string to be padded
        '								string to pad with - e.g "0"
        '								desired length of padded string
        '								T/F if to pad on left
        Dim iIndice As Short
        Dim sgTmp As String = ""

        On Error GoTo StrPad_Error

        If Len(i_sgStr) < i_iLen Then
            ' The pad string is appended iLen − Len(str) times, so a pad string longer than one
            ' character yields a result longer than iLen.
            For iIndice = 0 To i_iLen - Len(i_sgStr) - 1 Step 1
                sgTmp = sgTmp & i_sgPadstr
            Next iIndice
            'pack/resize the string to the correct width
            If i_bLeftPad Then
                StrPad = sgTmp & i_sgStr
            Else
                StrPad = i_sgStr & sgTmp
            End If
        Else
            ' Strings at or over the target length are cut to their leftmost iLen characters.
            StrPad = Microsoft.VisualBasic.Left(i_sgStr, i_iLen)
        End If

        Exit Function

StrPad_Error:
        Return ""
    End Function

    ''' <summary>
    ''' Reads five bytes as a 40-bit position mask. It returns False if a read fails, leaving
    ''' io_iPositions and farrPositionIDs holding only what was decoded so far.
    ''' </summary>
    Public Function doTyres(ByRef i_fs As FileStream, ByRef io_iPositions As Short) As Boolean
        Dim bContinue As Boolean
        Dim iByteIndex As Byte
        Dim iBit As Short
        Dim iByte As Short
        Dim bTyreByte As Byte

        'sets number of positions

        On Error GoTo doTyres_Error

        bContinue = True
        io_iPositions = 0
        ' Resets the ID list to a single element. With no bits set, it keeps that one element
        ' while io_iPositions stays 0.
        ReDim farrPositionIDs(0)

        For iByteIndex = 0 To 4
            ' get a byte from the file
            If Not ReadFile(i_fs, bTyreByte) Then
                doTyres = False
                Exit Function
            End If

            iByte = bTyreByte
            iByte = iByte And &HFF

            ' Each byte covers eight positions. iBit starts at byteIndex×8 and is incremented
            ' before the test, so bit 0 of byte 0 is position 1 and bit 7 of byte 4 is position
            ' 40. Byte 0x05 in first place gives positions 1 and 3.
            iBit = iByteIndex << 3
            ' The loop ends once no set bits remain, so high zero bits are never visited.
            While iByte <> 0
                ' increment to next bit
                iBit = iBit + 1
                ' check if this bit is on
                If iByte And 1 Then
                    ' store it if needs be
                    If io_iPositions > 0 Then
                        ' The first ID goes into the existing element 0; each later one grows the
                        ' array by one, keeping IDs in ascending order.
                        ReDim Preserve farrPositionIDs(io_iPositions)
                    End If
                    farrPositionIDs(io_iPositions) = iBit
                    ' Flags are only ever set to True here; flags from an earlier call are not
                    ' cleared.
                    farrAllTyres(iBit) = True
                    io_iPositions = io_iPositions + 1
                End If
                ' shift along 1 bit
                iByte = iByte >> 1
            End While
        Next iByteIndex

        ' bContinue is never changed, so completing all five reads returns True.
        doTyres = bContinue
        Exit Function

doTyres_Error:

        Call gnErrWhere("doTyres()", Nothing, "")

        ' On any error the position count is reported as zero.
        io_iPositions = 0

        doTyres = False
    End Function
End Class
