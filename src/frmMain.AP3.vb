Imports System.IO

Partial Friend Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads the AP3 data file fsgImportFile (a 1024-byte header, then one record a logging time)
    ''' into the data arrays, a CSV file beside it (same name, .csv) and the Excel report. A file
    ''' shorter than the header or with no position in use gives False and a message in io_sgMSG.
    ''' </summary>
    Public Function AP3_To_Excel_FS(ByRef io_sgMSG As String) As Boolean

        ' Any run-time error jumps to ErrorHandler, which logs it, sets the result to False and
        ' resumes at Done, so the cleanup always runs.
        On Error GoTo ErrorHandler

        Dim fs As FileStream = Nothing
        Dim arrHdr(1023) As Byte, arrRec() As Byte, bKind As Byte
        Dim iPositions, iTemp As Short
        Dim iPos, iSheet, i, iOfs, iPress, iRef, iFault, iRF As Integer
        Dim lLineCount(fiMaxTyres) As Integer
        Dim bResult, bExtraStatus, bExcel As Boolean
        Dim dDate As Date
        Dim sgWarn As String

        fbPulseImport = False
        fsgPressureUnit = Trim(cboPressureUnit.Text)
        fsgTempUnit = Trim(cboTempUnit.Text)
        ' A fresh array of 41 False flags clears the positions of any earlier import before
        ' doTyres sets flags for positions 1 to 40 from the mask.
        ReDim farrAllTyres(40)

        'Header: monitor ID, positions in use (doTyres), vehicle ID, sensor IDs, logging interval
        fs = New FileStream(fsgImportFile, FileMode.Open, FileAccess.Read)
        flFilePointer = 1
        flProgressSetPoint = 0
        fbEOF = False
        ProgressBar1.Maximum = fs.Length + 2
        For i = 0 To 1023
            ReadFile(fs, arrHdr(i))
        Next
        ' The pointer is moved back so doTyres re-reads header bytes 6 to 10 (counting from 1),
        ' the five mask bytes between the monitor ID and the vehicle ID.
        flFilePointer = 6
        ' The header must have been read in full, the mask must have been read, and at least one
        ' position must be in use.
        bResult = Not fbEOF AndAlso doTyres(fs, iPositions) AndAlso iPositions > 0

        If Not bResult Then
            io_sgMSG = "The file '" & fsgImportFile & "' is not an AP3 data file (no header or no position in use). Unable to continue."
        Else
            fsgMonitorID = Trim(fEncoding.GetString(arrHdr, 0, 5))
            fsgVehID = Trim(fEncoding.GetString(arrHdr, 10, 16))
            For i = 1 To MAX_TIRES_AP3
                ' Each sensor ID is four header bytes shown as hex with the dashes removed, so
                ' bytes 0A 1B 2C 3D give "0A1B2C3D". Position 1 starts at byte 26.
                farrSensorIDs(i) = BitConverter.ToString(arrHdr, 22 + 4 * i, 4).Replace("-", "")
            Next

            ' This is set before Excel_Init so the cleanup at Done closes Excel even when setup
            ' fails partway.
            bExcel = True
            bResult = Excel_Init(fxlApp, fxlBook) AndAlso InitArrays()
            fCSVFile = My.Computer.FileSystem.OpenTextFileWriter(Path.ChangeExtension(fsgImportFile, ".csv"), False, fEncoding)
            fdStartDate = Nothing
            fdEndDate = Nothing

            'Readings: kind, date and time, then TIREWORDS bytes for each position in use; a record cut short ends the data
            ReDim arrRec(5 + TIREWORDS * iPositions)
            flFilePointer = 1025
            ' The loop stops on failure, cancel, end of file, or a kind byte other than 1 or 2.
            Do While bResult AndAlso Not fbCancelDownload AndAlso ReadFile(fs, bKind) AndAlso (bKind = 1 Or bKind = 2)
                For i = 0 To UBound(arrRec)
                    ReadFile(fs, arrRec(i))
                Next
                If fbEOF Then Exit Do
                ' A single kind-2 record is enough to turn on the extra status columns for the
                ' summary.
                bExtraStatus = bExtraStatus Or bKind = 2
                ' Byte 0 is years since 2000, followed by month, day, hour, minute and second. An
                ' impossible value raises an error and goes to the handler.
                dDate = New Date(2000 + arrRec(0), arrRec(1), arrRec(2), arrRec(3), arrRec(4), arrRec(5))
                If fdStartDate = Nothing Then fdStartDate = dDate

                iOfs = 6
                ' Only flagged positions use bytes, taken in ascending order, which matches the
                ' order of bits in the mask.
                For iPos = 1 To fiMaxTyres
                    ' Testing bResult here stops further writes once one has failed.
                    If farrAllTyres(iPos) And bResult Then
                        iPress = arrRec(iOfs)
                        iTemp = arrRec(iOfs + 1)
                        iRef = arrRec(iOfs + 2)
                        iFault = arrRec(iOfs + 3)
                        iRF = arrRec(iOfs + 4)
                        iOfs += TIREWORDS

                        ' AndAlso skips the Excel row if the CSV write fails. An RF byte of 255
                        ' means no value and is written as blank.
                        bResult = WriteCSVLine(fsgMonitorID, CStr(arrRec(1)), CStr(arrRec(2)), CShort(arrRec(0)), dDate.ToString("HH:mm:ss"), farrSensorIDs(iPos), CStr(iPos), StrPad(CStr(iPress), " ", 3, True), iTemp, CStr(iRef), CStr(iFault), IIf(iRF = 255, "", CStr(iRF)), io_sgMSG) _
                            AndAlso WriteExcelLine(lLineCount(iPos), fsgMonitorID, dDate, farrSensorIDs(iPos), CStr(iPos), CStr(iPress), iTemp, CStr(iRef), IIf(iFault = 0, "", CStr(iFault)), IIf(iRF = 255, "", CStr(iRF)), iPos)

                        'Summary figures: pressures in PSI (Excel_SummarySheet converts them), counts, RF sum and count
                        If iRef > 0 And iRef < 250 Then farrSummary(iPos, IX_SUMMARY_REFPRESSURE) = iRef
                        ' Pressure bytes of 250 and above are not readings; 250 and 254 count as
                        ' missed readings.
                        If iPress = 250 Or iPress = 254 Then farrSummary(iPos, IX_SUMMARY_NUMMISSEDREADINGS) += 1
                        If iTemp < 250 And iTemp > ALARM_HIGHTEMP Then farrSummary(iPos, IX_SUMMARY_NUMHIGHTEMP) += 1
                        If iRF <> 255 Then
                            farrSummary(iPos, IX_SUMMARY_RFSTRENGTH) += iRF
                            farrSummary(iPos, IX_SUMMARY_RFCOUNT) += 1
                        End If
                        If iPress < 250 Then
                            farrSummary(iPos, IX_SUMMARY_PRESSURE) = iPress
                            farrSummary(iPos, IX_SUMMARY_NUMREADINGS) += 1
                            sgWarn = ""
                            ' The very-low test comes first, so a pressure below both low
                            ' thresholds counts only as ALARM_VLP.
                            If iRef > 0 And iRef < 250 Then sgWarn = IIf(iPress < iRef * ALARM_LOW_2, ALARM_VLP, IIf(iPress < iRef * ALARM_LOW_1, ALARM_LP, IIf(iPress > iRef * ALARM_HIGH_1, ALARM_HP, "")))
                            If sgWarn.Length > 0 Then
                                farrSummary(iPos, IX_SUMMARY_NUMWARNINGS) += 1
                                ' The empty key means MyCollection never finds a match and always
                                ' appends the alert. Pressure and reference are converted only
                                ' when BAR is selected.
                                fcolAlerts.Add(fiNumAlerts, "", "", New Object() {iPos, dDate, sgWarn, IIf(fsgPressureUnit = "PSI", iPress, PSItoBAR(iPress, 2)), IIf(fsgPressureUnit = "PSI", iRef, PSItoBAR(iRef, 2))}, Nothing)
                                fiNumAlerts += 1
                                ' Wrapping both strings in line feeds matches whole lines only, so
                                ' an existing "VLP" line does not hide a new "LP".
                                If InStr(vbLf & farrSummary(iPos, IX_SUMMARY_MESSAGES) & vbLf, vbLf & sgWarn & vbLf) = 0 Then
                                    farrSummary(iPos, IX_SUMMARY_MESSAGES) &= IIf(farrSummary(iPos, IX_SUMMARY_MESSAGES) = "", "", vbLf) & sgWarn
                                End If
                            End If
                        End If
                    End If
                Next
            Loop
            fCSVFile.Close()

            'One sheet a position, then the Summary sheet
            For iPos = 1 To fiMaxTyres
                If farrAllTyres(iPos) And bResult And Not fbCancelDownload Then
                    ' The RF total becomes an average rounded to one decimal, so a sum of 250 over
                    ' 3 readings gives 83.3.
                    If farrSummary(iPos, IX_SUMMARY_RFCOUNT) > 0 Then farrSummary(iPos, IX_SUMMARY_RFSTRENGTH) = Math.Round(farrSummary(iPos, IX_SUMMARY_RFSTRENGTH) / farrSummary(iPos, IX_SUMMARY_RFCOUNT), 1)
                    ' iSheet counts only the sheets actually made, so sheet 1 belongs to the first
                    ' position in use.
                    iSheet += 1
                    bResult = Excel_SetPositionDataAndFormat(iSheet, iPos, lLineCount, io_sgMSG)
                End If
            Next
            If bResult And Not fbCancelDownload Then
                ' The last two header bytes form a little-endian number; &H2C and &H01 give 44 +
                ' 256 = 300.
                bResult = Excel_SummarySheet(bExtraStatus, arrHdr(1022) + arrHdr(1023) * 256, lLineCount, iSheet)
            End If
        End If

Done:
        ' Resume Next lets the closes run even when a stream was never opened or is already
        ' closed.
        On Error Resume Next
        fs.Close()
        fCSVFile.Close()
        ' After failure or cancel the workbook is closed unsaved. After success Excel is left open
        ' with the report.
        If bExcel And (Not bResult Or fbCancelDownload) Then
            fxlBook.Close(False)
            fxlApp.Quit()
            CultureInfoOFF()
        End If
        Return bResult

ErrorHandler:
        gnErrWhere("AP3_To_Excel_FS()")
        bResult = False
        Resume Done

    End Function

    ''' <summary>
    ''' Makes data sheet i_iSheet, "Pos n", for position i_iPos: the first renames the workbook's
    ''' only sheet, later ones are added after it. Title, parameters, the column titles in the row
    ''' above DATA_ROW_START and the position's rows of farrAllData from DATA_ROW_START.
    ''' </summary>
    Public Function Excel_SetPositionDataAndFormat(ByVal i_iSheet As Short, ByVal i_iPos As Short, ByVal i_lLineCount() As Integer, ByRef io_sgMSG As String) As Boolean

        On Error GoTo ErrorHandler

        Dim colParams As New MyCollection
        ' With 12 lines the data fills rows DATA_ROW_START to DATA_ROW_START + 11.
        Dim lLastRow As Long = DATA_ROW_START + i_lLineCount(i_iPos) - 1

        ' The first sheet reuses the workbook's existing first worksheet instead of adding one.
        If i_iSheet = 1 Then
            fxlSheet_Data = fxlBook.Worksheets(1)
            fxlSheet_Data.Name = "Pos " & i_iPos
        ElseIf Not Excel_Bas.xlAddWorksheet(fxlBook, fxlSheet_Data, "Pos " & i_iPos, BeforeAfter.After, False) Then
            Return False
        End If
        ' The start row is kept for each position so later formulas can find where that position's
        ' data begins.
        farrStartRow(i_iPos) = DATA_ROW_START

        With fxlSheet_Data
            Excel_Bas.SetWorksheetHeader(fxlSheet_Data, .Range(.Cells(1, 1), .Cells(1, TITLE_COLS)), "Pressure Data - Pos " & i_iPos, 2, 49)
            ' An empty key makes every Add append, so the parameters appear in the order added.
            colParams.Add("Monitor ID", fsgMonitorID, "", Nothing)
            colParams.Add("Vehicle ID", fsgVehID, "", Nothing)
            colParams.Add("Sensor ID", farrSensorIDs(i_iPos), "", Nothing)
            Excel_Bas.AddParamsToWorksheet(fxlSheet_Data, colParams, PARAM_ROW_START, 3, 8)

            FormatColumnTitles(.Range(.Cells(DATA_ROW_START - 1, 1), .Cells(DATA_ROW_START - 1, NUM_COLS)), farrHeaders)
            ' A position with no lines still gets its title and column titles, but no data, date
            ' format or borders.
            If i_lLineCount(i_iPos) > 0 Then
                .Range(.Cells(DATA_ROW_START, 1), .Cells(lLastRow, NUM_COLS)).Value = farrAllData(i_iPos)
                If fbFormatExcelDates Then .Range(.Cells(DATA_ROW_START, 1), .Cells(lLastRow, 1)).NumberFormatLocal = fsgExcelDateFormat
                FormatColumnBorders(.Range(.Cells(DATA_ROW_START, 1), .Cells(lLastRow, NUM_COLS)))
            End If
            .Cells.EntireColumn.AutoFit()
        End With

        Return True

ErrorHandler:
        gnErrWhere("Excel_SetPositionDataAndFormat()")
        ' Return ends the handler, so the Resume after it is never reached.
        Return False
        Resume

    End Function

    ''' <summary>
    ''' Defines on each Pos sheet what MelteFenMods_SummarySheet and Excel_SummarySheet read there:
    ''' the variance (pressure / reference pressure) in column 7 and, below the data, the cells
    ''' AVERAGE_, STDEV_, MIN_, MAX_PRESSURE, COUNT_READINGS and AVERAGE_, STDEV_VARIANCE.
    ''' </summary>
    Public Sub MelteFenMods_DataSheets(ByRef i_xlApp As Excel.Application, ByRef i_xlBook As Excel.Workbook, ByRef i_xlSheetSummary As Excel.Worksheet, ByRef i_xlSheetData As Excel.Worksheet, ByVal i_arrStartRow As Object, ByVal i_lLineCount() As Integer, ByVal i_iPosCount As Integer)

        On Error GoTo ErrorHandler

        ' These names are used both as worksheet functions in the formulas and as prefixes for the
        ' defined names.
        Dim arrStat() As String = {"AVERAGE", "STDEV", "MIN", "MAX", "COUNT"}
        Dim lRow As Long

        For iPos As Integer = 1 To fiMaxTyres
            If farrAllTyres(iPos) Then
                With i_xlBook.Worksheets("Pos " & iPos)
                    ' One blank row is left after the data. With a start row of 10 and 5 lines,
                    ' data fills rows 10 to 14 and the statistics take rows 16 to 20.
                    lRow = i_arrStartRow(iPos) + i_lLineCount(iPos) + 1
                    .Cells(i_arrStartRow(iPos) - 1, 7).Value = "Variance"
                    ' VARIANCE_DATA and PRESSURE_DATA must already be defined on the sheet. Each
                    ' row divides column 2 by column 5 when column 2 is a number and column 5 is
                    ' positive, so 90 over 100 shows 90%; otherwise the cell is blank.
                    .Range("VARIANCE_DATA").FormulaR1C1 = "=IF(AND(ISNUMBER(RC2),N(RC5)>0),RC2/RC5,"""")"
                    .Range("VARIANCE_DATA").NumberFormat = "0%"
                    For i As Integer = 0 To 4
                        .Cells(lRow + i, 1).Value = arrStat(i)
                        ' IFERROR turns errors into blanks, such as STDEV over fewer than two
                        ' readings.
                        .Cells(lRow + i, 2).Formula = "=IFERROR(" & arrStat(i) & "(PRESSURE_DATA),"""")"
                        ' The names are added through the worksheet's Names, so each Pos sheet
                        ' gets its own AVERAGE_PRESSURE and the others. Index 4 is named
                        ' COUNT_READINGS instead of COUNT_PRESSURE.
                        .Names.Add(Name:=IIf(i = 4, "COUNT_READINGS", arrStat(i) & "_PRESSURE"), RefersToR1C1:="='Pos " & iPos & "'!R" & (lRow + i) & "C2")
                        ' Only the average and the standard deviation are calculated for the
                        ' variance column.
                        If i < 2 Then
                            .Cells(lRow + i, 7).Formula = "=IFERROR(" & arrStat(i) & "(VARIANCE_DATA),"""")"
                            .Names.Add(Name:=arrStat(i) & "_VARIANCE", RefersToR1C1:="='Pos " & iPos & "'!R" & (lRow + i) & "C7")
                        End If
                    Next
                End With
            End If
        Next
        Exit Sub

ErrorHandler:
        ' One error ends the loop, so any remaining sheets get no formulas.
        gnErrWhere("MelteFenMods_DataSheets()")
        Exit Sub
        Resume

    End Sub

End Class
