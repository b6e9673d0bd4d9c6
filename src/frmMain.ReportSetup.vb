' Builds the empty tables a tyre report is filled from and pastes logo images into an Excel
' worksheet. InitArrays sizes and titles the form-level header, summary, per-position and alert
' structures, reading fsgPressureUnit, fsgTempUnit and fiMaxTyres, so those must hold their values
' before it runs. AddLogosToWorksheet copies each logo resource to the clipboard, pastes it at
' column A of a given row and slides the new picture to a given left offset. fbTyreSafeVersion
' picks between a two-logo set and a three-logo set.
Option Explicit On


Imports Microsoft.Office
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Net.Mail

Imports System.Drawing.Printing

Imports System.Drawing


Partial Friend Class frmMain
	Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' False pastes VMCLogo then PProLogo; True pastes VMCLogo, PProLogo_Tyre and TyreSafeLogo.
    ''' </summary>
    Dim fbTyreSafeVersion As Boolean

    ''' <summary>
    ''' Returns True when every array is built, or False after gnErrWhere has reported the first
    ''' error raised.
    ''' </summary>
    Function InitArrays() As Boolean

        On Error GoTo error_handler

        ' One title row with columns 0 to 6, so each IX_ column constant used below must lie in
        ' that range.
        ReDim farrHeaders(0, 6)
        farrHeaders(0, IX_TIME) = "Reading Date"
        farrHeaders(0, IX_PRESSURE) = "Pressure (" & fsgPressureUnit & ")"
        ' fiPressCol, fiFaultCol and fiRefPressCol are literal column numbers, not taken from the
        ' IX_ constants, so they must be kept in step by hand if the column order changes.
        fiPressCol = 2 '(starts at 0)
        ' "Convert F to C" also gets the Celsius title; any other value, including an empty one,
        ' falls to Fahrenheit.
        If fsgTempUnit = "C" Or fsgTempUnit = "Convert F to C" Then
            farrHeaders(0, IX_TEMP) = "Temperature (C)"
        Else
            farrHeaders(0, IX_TEMP) = "Temperature (F)"
        End If
        farrHeaders(0, IX_FAULT) = "Fault *"
        fiFaultCol = 4
        farrHeaders(0, IX_REFPRESS) = "Reference Pressure (" & fsgPressureUnit & ")"
        fiRefPressCol = 5
        farrHeaders(0, IX_SIGNAL) = "Signal Strength"

        ' Row 0 holds the titles and row n holds position n, so rows run 0 to fiMaxTyres; columns
        ' run 0 to 9.
        ReDim farrSummary(fiMaxTyres, 9) 'header plus max tyres: position, n readings, n warnings, n high temps, RF, n missed readings, n changed positions
        farrSummary(0, IX_SUMMARY_POS) = "Pos"
        farrSummary(0, IX_SUMMARY_PRESSURE) = "Pressure (" & fsgPressureUnit & ")"
        farrSummary(0, IX_SUMMARY_REFPRESSURE) = "Reference Pressure (" & fsgPressureUnit & ")"
        farrSummary(0, IX_SUMMARY_NUMREADINGS) = "# Readings"
        farrSummary(0, IX_SUMMARY_NUMMISSEDREADINGS) = "# Missed Readings"
        farrSummary(0, IX_SUMMARY_NUMWARNINGS) = "# Warnings"
        farrSummary(0, IX_SUMMARY_NUMHIGHTEMP) = "# High Temp"
        farrSummary(0, IX_SUMMARY_RFSTRENGTH) = "Avg RF"
        farrSummary(0, IX_SUMMARY_MESSAGES) = "Messages"
        farrSummary(0, IX_SUMMARY_RFCOUNT) = "" 'choose col

        ' These are indexed by position 1 to fiMaxTyres; element 0 is sized but the loop below
        ' never fills it.
        ReDim farrStartRow(fiMaxTyres)
        ReDim farrAllData(fiMaxTyres)
        ReDim farrImageRow(fiMaxTyres)

        fiNumAlerts = 0
        ' The first entry added to fcolAlerts carries the alert column titles under number 0;
        ' fiNumAlerts then becomes 1, the count of entries so far.
        fcolAlerts.Add(fiNumAlerts, "", "", New Object() {"Pos", "Reading Date", "Warning", fsgPressureUnit, "Ref. " & fsgPressureUnit}, Nothing)
        fiNumAlerts += 1

        For PosLoop As Integer = 1 To fiMaxTyres
            ' farrAllData is jagged: each position gets its own block of MAX_DATA_ROWS + 1 rows by
            ' 7 columns, so fiMaxTyres = 4 allocates four separate blocks.
            ReDim farrAllData(PosLoop)(MAX_DATA_ROWS, 6)
            farrSummary(PosLoop, IX_SUMMARY_POS) = "Pos " & PosLoop
            ' Counters start at zero for every position.
            farrSummary(PosLoop, IX_SUMMARY_NUMREADINGS) = 0 'n readings
            farrSummary(PosLoop, IX_SUMMARY_NUMMISSEDREADINGS) = 0 'n missed
            farrSummary(PosLoop, IX_SUMMARY_NUMWARNINGS) = 0 'n warnings
            farrSummary(PosLoop, IX_SUMMARY_NUMHIGHTEMP) = 0 'n high temp
            farrSummary(PosLoop, IX_SUMMARY_RFSTRENGTH) = 0 'RF
            farrSummary(PosLoop, IX_SUMMARY_MESSAGES) = "" 'messages
            farrSummary(PosLoop, IX_SUMMARY_RFCOUNT) = 0
        Next

        'pp v3.6.1
        ReDim farrPositionIDs(0)

        InitArrays = True

        Exit Function

error_handler:
        gnErrWhere("InitArrays()", Nothing, "")
        InitArrays = False
        Exit Function
        Resume
    End Function

    ''' <summary>
    ''' Pastes via the clipboard, so whatever the clipboard held before is replaced; i_Image2Left
    ''' places the second logo in both variants, and i_Image3Left is used only when
    ''' fbTyreSafeVersion is True.
    ''' </summary>
    Sub AddLogosToWorksheet(ByRef i_xlSheet As Excel.Worksheet, i_iImageRow As Long, i_Image1Left As Short, i_Image2Left As Short, i_Image3Left As Short)

        On Error GoTo error_handler

        Dim iPictures As Short
        Dim iRetry As Short
        Dim bOK As Boolean

        i_xlSheet.Select()

        ' Worksheet.Paste with no destination pastes at the current selection, so this cell fixes
        ' the top-left corner of every logo.
        i_xlSheet.Range("A" & i_iImageRow).Select()

        'I don't know why it can't paste the first time around sometimes, after a couple of reties it works
        iRetry = 0
        bOK = False
        ' One paste plus up to 10 retries: on the eleventh failure the loop exits with bOK still
        ' False and the picture is not moved. If the clipboard still holds no image after two
        ' SetImage calls, this logo is skipped entirely.
        While True

            ' Re-armed on every pass because the Resume Next below would otherwise stay in force
            ' for the rest of the sub.
            On Error GoTo error_handler

            '1) logo 1 - paste from clipboard - Centre
            Clipboard.SetImage(My.Resources.VMCLogo)
            If Not Clipboard.ContainsImage Then
                Clipboard.SetImage(My.Resources.VMCLogo)
            End If
            If Clipboard.ContainsImage Then

                i_xlSheet.Select()
                ' DoEvents lets pending window messages run before the paste.
                System.Windows.Forms.Application.DoEvents()

                ' Paste errors are tested through Err.Number here instead of jumping to the
                ' handler.
                On Error Resume Next

                i_xlSheet.Paste()
                If Err.Number <> 0 Then
                    If iRetry < 10 Then
                        iRetry += 1
                        Debug.Print("Image 1, retry #" & iRetry)
                        Err.Clear()
                        Sleep(10)
                    Else
                        Exit While
                    End If
                Else
                    bOK = True
                    Exit While
                End If
            Else
                GoTo logo_2
            End If
        End While

        On Error GoTo error_handler
        If bOK Then

            ' The newest picture is taken to be the last in the 1-based Pictures collection; if
            ' nothing was pasted but the sheet already had pictures, bOK guards against moving one
            ' of them.
            iPictures = i_xlSheet.Pictures.count
            If iPictures > 0 Then
                i_xlSheet.Pictures(iPictures).ShapeRange.left = i_Image1Left
            End If
        End If
logo_2:

        ' Each of the three blocks below repeats the same clipboard, paste and retry pattern with
        ' a different image.
        If Not fbTyreSafeVersion Then

            '2) logo 2 - paste from clipboard - Right
            iRetry = 0
            bOK = False
            While True

                On Error GoTo error_handler

                Clipboard.SetImage(My.Resources.PProLogo)
                If Not Clipboard.ContainsImage Then
                    Clipboard.SetImage(My.Resources.PProLogo)
                End If
                If Clipboard.ContainsImage Then

                    i_xlSheet.Select()
                    System.Windows.Forms.Application.DoEvents()

                    On Error Resume Next

                    i_xlSheet.Paste()
                    If Err.Number <> 0 Then
                        If iRetry < 10 Then
                            iRetry += 1
                            Debug.Print("Image 2, retry #" & iRetry)
                            Err.Clear()
                            Sleep(10)
                        Else
                            Exit While
                        End If
                    Else
                        bOK = True
                        Exit While
                    End If
                Else
                    GoTo logo_2_done
                End If
            End While

            On Error GoTo error_handler
            If bOK Then

                iPictures = i_xlSheet.Pictures.count
                If iPictures > 0 Then
                    i_xlSheet.Pictures(iPictures).ShapeRange.left = i_Image2Left
                End If
            End If
logo_2_done:
        Else

            '2) logo 2 - paste from clipboard - Right
            iRetry = 0
            bOK = False
            While True

                On Error GoTo error_handler

                Clipboard.SetImage(My.Resources.PProLogo_Tyre)
                If Not Clipboard.ContainsImage Then
                    Clipboard.SetImage(My.Resources.PProLogo_Tyre)
                End If
                If Clipboard.ContainsImage Then

                    i_xlSheet.Select()
                    System.Windows.Forms.Application.DoEvents()

                    On Error Resume Next

                    i_xlSheet.Paste()
                    If Err.Number <> 0 Then
                        If iRetry < 10 Then
                            iRetry += 1
                            Debug.Print("Image 3, retry #" & iRetry)
                            Err.Clear()
                            Sleep(10)
                        Else
                            Exit While
                        End If
                    Else
                        bOK = True
                        Exit While
                    End If
                Else
                    GoTo logo_3
                End If
            End While

            On Error GoTo error_handler
            If bOK Then

                iPictures = i_xlSheet.Pictures.count
                If iPictures > 0 Then
                    ' In this variant the second logo also goes to i_Image2Left.
                    i_xlSheet.Pictures(iPictures).ShapeRange.left = i_Image2Left
                End If
            End If
' Also reached when PProLogo_Tyre cannot be put on the clipboard, so the third logo is still
' tried.
logo_3:

            '3) logo 3 - paste from clipboard - Right
            iRetry = 0
            bOK = False
            While True

                On Error GoTo error_handler

                'logo from resources
                Clipboard.SetImage(My.Resources.TyreSafeLogo)
                If Not Clipboard.ContainsImage Then
                    Clipboard.SetImage(My.Resources.TyreSafeLogo)
                End If
                If Clipboard.ContainsImage Then

                    i_xlSheet.Select()
                    System.Windows.Forms.Application.DoEvents()

                    On Error Resume Next

                    i_xlSheet.Paste()
                    If Err.Number <> 0 Then
                        If iRetry < 10 Then
                            iRetry += 1
                            Debug.Print("Image 4, retry #" & iRetry)
                            Err.Clear()
                            Sleep(10)
                        Else
                            Exit While
                        End If
                    Else
                        bOK = True
                        Exit While
                    End If
                Else
                    GoTo logos_done
                End If
            End While

            On Error GoTo error_handler
            If bOK Then

                iPictures = i_xlSheet.Pictures.count
                If iPictures > 0 Then
                    i_xlSheet.Pictures(iPictures).ShapeRange.left = i_Image3Left
                End If
            End If

        End If

' Every path, including skipped logos and exhausted retries, ends here silently without calling
' gnErrWhere.
logos_done:
        Exit Sub

' An error outside the Resume Next regions is reported and the sub exits, so any logos not yet
' pasted are left out.
error_handler:
        gnErrWhere("AddLogosToWorksheet()", Nothing, "")
        Exit Sub
        Resume
    End Sub


End Class
