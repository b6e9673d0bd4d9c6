Imports System.Xml
Imports System.Globalization

Partial Friend Class frmMain
    Inherits System.Windows.Forms.Form

    'The layout in force for the unit of the layout being imported (set by its unit events)
    Private fsgXMLLayoutInForce As String = ""

    'Loops through the XML file to find all tyre position layouts: one entry a unit and layout, counting its unit events
    Public Function ImportXML_FindAllLayouts(ByRef i_elemList As XmlNodeList, ByRef io_sgMSG As String) As Boolean

        Dim XMLLayoutsItem As XMLLayouts
        Dim XMLLayoutsFound As XMLLayouts

        Try

            ' Clearing first means each call rebuilds the layout list from this node list alone.
            flstLayouts.Clear()

            For Each elem As XmlNode In i_elemList

                ' Only unit events describe layouts, so every other event type is passed over here
                ' and checked later, when the events are processed.
                If elem.Attributes("type").Value = "unit" Then

                    ' One unreadable unit event stops the whole search, because its layout could
                    ' not be counted.
                    If ImportXML_EventLacks(elem).Length > 0 Then
                        io_sgMSG = "Data file contains a unit event that cannot be read. Unable to continue."
                        Return False
                    End If

                    XMLLayoutsItem = New XMLLayouts()
                    XMLLayoutsItem.VehPos = elem.Attributes("upos").Value
                    XMLLayoutsItem.UnitSN = elem.Attributes("usn").Value
                    XMLLayoutsItem.UnitID = elem.Attributes("uid").Value
                    XMLLayoutsItem.RawLayout = elem.Attributes("layout").Value
                    'No axle (0) and 6 are not tyre counts: 24000000 is the layout 24
                    XMLLayoutsItem.Layout = XMLLayoutsItem.RawLayout.Replace("0", "").Replace("6", "")
                    ' The parse cannot fail here, because ImportXML_EventLacks has already checked
                    ' that tstamp parses with the same culture.
                    XMLLayoutsItem.dTimestamp = DateTime.Parse(elem.Attributes("tstamp").Value, CultureInfo.GetCultureInfo("en-US"), DateTimeStyles.AssumeLocal)

                    ' A layout made only of 0s and 6s strips to "" and is left out, so it is never
                    ' offered as a choice.
                    If XMLLayoutsItem.Layout.Length > 0 Then
                        ' Entries are keyed by unit serial and stripped layout, so raw layouts
                        ' 24000000 and 2400 for one unit share one entry; that entry keeps the
                        ' position, ID and timestamp of its first event.
                        XMLLayoutsFound = flstLayouts.Find(Function(f) f.UnitSN = XMLLayoutsItem.UnitSN And f.Layout = XMLLayoutsItem.Layout)
                        If XMLLayoutsFound Is Nothing Then
                            XMLLayoutsFound = XMLLayoutsItem
                            flstLayouts.Add(XMLLayoutsFound)
                        End If
                        ' The count covers every unit event with that key, including the first
                        ' one, so three such events give Count 3.
                        XMLLayoutsFound.Count += 1
                    End If

                End If

            Next

            'Sort the layouts
            flstLayouts = flstLayouts.OrderBy(Function(f) f.VehPos).ThenBy(Function(f) f.UnitSN).ThenBy(Function(f) f.dTimestamp).ToList

        Catch ex As Exception

            ' On failure io_sgMSG is left unchanged; the error is reported through gnErrWhere.
            gnErrWhere("ImportXML_FindAllLayouts()", ex)
            Return False

        End Try

        Return True

    End Function

    'Fills the layouts grid: a row a unit, its layouts found plus "Do Not Import", the most frequent chosen
    Private Sub FillXMLLayoutsGrid()

        On Error GoTo ErrorHandler

        Dim cboCell As DataGridViewComboBoxCell
        Dim sgLayout As String = ""

        grdVehLayouts.Rows.Clear()

        ' The list is already sorted by position, serial and time, so the rows come in order of
        ' the first position each unit appears at.
        For Each grpUnit In flstLayouts.GroupBy(Function(f) f.UnitSN)
            With grpUnit.First
                ' The new row's third cell is the layout combo box; the last three values repeat
                ' position, serial and ID as separate columns.
                cboCell = grdVehLayouts.Rows(grdVehLayouts.Rows.Add(.VehPos & ", " & .UnitSN, .UnitID, Nothing, .VehPos, .UnitSN, .UnitID)).Cells(2)
            End With
            ' The most frequent layout comes first; OrderByDescending keeps the sorted order for
            ' ties, so the earlier position and time win a tie.
            For Each XMLLayoutsItem As XMLLayouts In grpUnit.OrderByDescending(Function(f) f.Count)
                ' Each digit is a tyre count on one axle, so Layout "24" found 3 times shows as "2
                ' x 4 (found 3 times)".
                sgLayout = String.Join(" x ", XMLLayoutsItem.Layout.Select(Function(c) CStr(c))) & " (found " & XMLLayoutsItem.Count & " times)"
                cboCell.Items.Add(sgLayout)
                ' Only the first item, the most frequent, becomes the default choice.
                If cboCell.Value Is Nothing Then cboCell.Value = sgLayout
            Next
            ' "Do Not Import" is added last, so it is never the default, because every group holds
            ' at least one layout.
            cboCell.Items.Add("Do Not Import")
        Next

        Exit Sub

ErrorHandler:

        gnErrWhere("FillXMLLayoutsGrid()")
        Exit Sub

        Resume

    End Sub

    'The layout's tyres become the positions in use, its unit ID the vehicle ID; its workbook gets its own alert list
    Public Function ImportXML_ProcessLayout(ByRef io_sgMSG As String, ByVal i_XMLLayoutsItem As XMLLayouts) As Boolean

        On Error GoTo ErrorHandler

        ' Tyres are numbered on from axle to axle: for layout "24", axle 1 gets tyres 1–2 and axle
        ' 2 gets tyres 3–6.
        flstPositions.Clear()
        For iAxle As Integer = 1 To i_XMLLayoutsItem.Layout.Length
            For iTyre As Integer = 1 To Val(Mid(i_XMLLayoutsItem.Layout, iAxle, 1))
                flstPositions.Add(New XMLPositions With {.UnitSN = i_XMLLayoutsItem.UnitSN, .Axle = iAxle, .Tyre = flstPositions.Count + 1})
            Next
        Next

        ' With 6 positions, entries 1–6 become True and all later entries False; index 0 is not
        ' touched.
        For iTyre As Integer = 1 To UBound(farrAllTyres)
            farrAllTyres(iTyre) = (iTyre <= flstPositions.Count)
        Next

        fsgVehID = i_XMLLayoutsItem.UnitID
        ' ReDim without Preserve empties every sensor ID left over from the previous layout.
        ReDim farrSensorIDs(fiMaxTyres)
        ' Clearing this makes ImportXMLFile_CheckNode skip every event until a unit event for this
        ' unit sets the layout in force.
        fsgXMLLayoutInForce = ""
        ' Resetting this lets the first sens event of this layout set the start date in
        ' ImportXMLFile_ProcessNode.
        fdStartDate = Nothing

        fcolAlerts = New MyCollection
        fcolAlerts.OverwriteExisting = False

        Return True

ErrorHandler:

        gnErrWhere("ImportXML_ProcessLayout()")
        Return False

        Resume

    End Function

    'o_bSkip is True for an event that does not belong to the layout (another unit, or another layout in force);
    'False and a message for an event that lacks what it needs
    Public Function ImportXMLFile_CheckNode(ByVal i_elem As XmlNode, ByRef o_bSkip As Boolean, ByRef io_sgMSG As String, ByVal i_XMLLayoutsItem As XMLLayouts) As Boolean

        On Error GoTo ErrorHandler

        Dim sgType As String = i_elem.Attributes("type").Value
        Dim sgLacks As String = ImportXML_EventLacks(i_elem)

        ' Set before the checks, so an event that fails them is also reported as skipped.
        o_bSkip = True
        If sgLacks.Length > 0 Then
            io_sgMSG = "Data file contains a " & sgType & " event without a readable '" & sgLacks & "'. Unable to continue."
            Return False
        End If

        If sgType = "unit" And i_elem.Attributes("usn").Value = i_XMLLayoutsItem.UnitSN Then
            ' This is stripped the same way as in ImportXML_FindAllLayouts, so it can be compared
            ' with the chosen Layout.
            fsgXMLLayoutInForce = i_elem.Attributes("layout").Value.Replace("0", "").Replace("6", "")
        End If

        ' Take the chosen layout "24": a unit event for its unit with 24000000 lets that unit's
        ' events through, and a sens event for another serial is skipped. A later unit event with
        ' 2200 sets "22", so every event is skipped until the unit returns to 24.
        o_bSkip = (sgType <> "unit" And i_elem.Attributes("usn").Value <> i_XMLLayoutsItem.UnitSN) Or fsgXMLLayoutInForce <> i_XMLLayoutsItem.Layout

        Return True

ErrorHandler:

        gnErrWhere("ImportXMLFile_CheckNode()")
        Return False

        Resume

    End Function

    'The first attribute that the event needs and lacks (or a timestamp that is not en-US), else ""
    Private Function ImportXML_EventLacks(ByVal i_elem As XmlNode) As String

        ' The trailing space lets the type-specific names be appended, so a unit event needs
        ' "tstamp usn upos uid layout".
        Dim sgNeeds As String = "tstamp usn "

        ' A missing type attribute throws here; the exception is left to the caller's error
        ' handling.
        Select Case i_elem.Attributes("type").Value
            Case "unit" : sgNeeds &= "upos uid layout"
            Case "sens" : sgNeeds &= "tpos sid pres ref temp age rf fault"
            Case Else : sgNeeds &= "tpos pres ref msg"
        End Select

        For Each sgAttr As String In sgNeeds.Split(" "c)
            ' Names are checked in list order, so the first missing one is reported.
            If i_elem.Attributes(sgAttr) Is Nothing Then Return sgAttr
        Next

        ' A present but unparsable timestamp also counts as lacking, which protects the later
        ' DateTime.Parse calls that use the same culture.
        If Not DateTime.TryParse(i_elem.Attributes("tstamp").Value, CultureInfo.GetCultureInfo("en-US"), DateTimeStyles.AssumeLocal, Nothing) Then Return "tstamp"

        Return ""

    End Function

    'A unit event sets the vehicle position, a sens event writes a line for its tyre, an alert event adds a warning
    Public Function ImportXMLFile_ProcessNode(ByVal i_elem As XmlNode, ByRef io_dTimestamp As DateTime, ByRef io_iVehPos As Short, ByRef io_lLineCount() As Integer, ByRef io_sgMSG As String) As Boolean

        On Error GoTo ErrorHandler

        Dim iTyre As Integer

        With i_elem.Attributes

            ' The timestamp is passed back for every event type, including types that do nothing
            ' else.
            io_dTimestamp = DateTime.Parse(.ItemOf("tstamp").Value, CultureInfo.GetCultureInfo("en-US"), DateTimeStyles.AssumeLocal)

            Select Case .ItemOf("type").Value

                Case "unit"
                    io_iVehPos = CShort(.ItemOf("upos").Value)

                Case "sens"
                    ' The tyre position indexes farrSensorIDs, io_lLineCount and farrSummary, so a
                    ' value outside their bounds goes to ErrorHandler.
                    iTyre = CInt(.ItemOf("tpos").Value)
                    ' An unset Date equals Nothing, so only the first sens event since
                    ' ImportXML_ProcessLayout sets the start date.
                    If fdStartDate = Nothing Then fdStartDate = io_dTimestamp
                    farrSensorIDs(iTyre) = .ItemOf("sid").Value

                    ' A fault of "0" is written as an empty cell. A write failure returns False
                    ' without going through gnErrWhere.
                    If Not WriteExcelLine(io_lLineCount(iTyre), fsgMonitorID, io_dTimestamp, .ItemOf("sid").Value, .ItemOf("tpos").Value, .ItemOf("pres").Value, CShort(.ItemOf("temp").Value), .ItemOf("ref").Value, IIf(.ItemOf("fault").Value = "0", "", .ItemOf("fault").Value), .ItemOf("rf").Value, iTyre) Then
                        Return False
                    End If

                    'Summary figures: pressures in PSI (Excel_SummarySheet converts them), counts, average RF
                    farrSummary(iTyre, IX_SUMMARY_PRESSURE) = CInt(.ItemOf("pres").Value)
                    ' Only references from 1 to 249 are kept; any other value leaves the last
                    ' valid reference in place.
                    If CInt(.ItemOf("ref").Value) > 0 And CInt(.ItemOf("ref").Value) < 250 Then farrSummary(iTyre, IX_SUMMARY_REFPRESSURE) = CInt(.ItemOf("ref").Value)
                    farrSummary(iTyre, IX_SUMMARY_NUMREADINGS) += 1
                    ' Temperatures of 249 and above are not counted as high.
                    If CInt(.ItemOf("temp").Value) < 249 And CInt(.ItemOf("temp").Value) > ALARM_HIGHTEMP Then farrSummary(iTyre, IX_SUMMARY_NUMHIGHTEMP) += 1
                    farrSummary(iTyre, IX_SUMMARY_RFCOUNT) += 1
                    ' This is a running mean, avg += (x − avg) / n, with n already including this
                    ' reading: RF 80 then 90 gives 80, then 80 + 10/2 = 85.
                    farrSummary(iTyre, IX_SUMMARY_RFSTRENGTH) += (CInt(.ItemOf("rf").Value) - farrSummary(iTyre, IX_SUMMARY_RFSTRENGTH)) / farrSummary(iTyre, IX_SUMMARY_RFCOUNT)

                Case "alert"
                    iTyre = CInt(.ItemOf("tpos").Value)
                    farrSummary(iTyre, IX_SUMMARY_NUMWARNINGS) += 1
                    ' The alert row holds tyre, time, message, pressure and reference. Pressure
                    ' and reference stay as given when the unit is PSI; otherwise they are
                    ' converted to BAR with 2 decimals.
                    fcolAlerts.Add(fiNumAlerts, "", "", New Object() {iTyre, io_dTimestamp, .ItemOf("msg").Value, IIf(fsgPressureUnit = "PSI", .ItemOf("pres").Value, PSItoBAR(.ItemOf("pres").Value, 2)), IIf(fsgPressureUnit = "PSI", .ItemOf("ref").Value, PSItoBAR(.ItemOf("ref").Value, 2))}, Nothing)
                    ' fiNumAlerts is the key of each alert and advances after it is added, so the
                    ' keys follow event order.
                    fiNumAlerts += 1

            End Select

        End With

        Return True

ErrorHandler:

        gnErrWhere("ImportXMLFile_ProcessNode()")
        Return False

        Resume

    End Function

End Class
