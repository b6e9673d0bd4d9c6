' Downloads readings from a device over a serial link and turns them into spreadsheet rows or CSV
' lines. DownloadToAP3File_SR fills the CRC table with mbus_FillCRCTable, then trades ACK or NAK
' replies with the device packet by packet and appends each payload that passes its counter and
' CRC checks to a temporary .ap3 file. ReadFile walks a file one byte per call through the shared
' 1-based flFilePointer and moves the progress bar. WriteExcelLine and WriteCSVLine blank flagged
' values and write one reading into farrAllData or fCSVFile. InitializeDevice sets fiCommMode from
' the ready-mode attempt, and GetExtraStatus reads one setting from the device menu text.
Option Explicit On
Imports System.Text
Imports System.IO
Imports System.IO.Ports
Imports Microsoft.VisualBasic.Compatibility

Partial Friend Class frmMain
    Inherits System.Windows.Forms.Form

    'Download/Import/Upload Working data

    'Configuration data

    'Excel Working data file



    'Creates a table that can be used for CRC calculations
    'Storage for the table needs to be dimensioned first
    Public Sub mbus_FillCRCTable()
        ' Sets each of the 256 entries at indices 0 through 255, so usCRC must hold at least 256
        ' elements before the call. DownloadToAP3File_SR calls this before it checks any packet.
        usCRC(0) = 0
        usCRC(1) = 49345
        usCRC(2) = 49537
        usCRC(3) = 320
        usCRC(4) = 49921
        usCRC(5) = 960
        usCRC(6) = 640
        usCRC(7) = 49729
        usCRC(8) = 50689
        usCRC(9) = 1728
        usCRC(10) = 1920
        usCRC(11) = 51009
        usCRC(12) = 1280
        usCRC(13) = 50625
        usCRC(14) = 50305
        usCRC(15) = 1088
        usCRC(16) = 52225
        usCRC(17) = 3264
        usCRC(18) = 3456
        usCRC(19) = 52545
        usCRC(20) = 3840
        usCRC(21) = 53185
        usCRC(22) = 52865
        usCRC(23) = 3648
        usCRC(24) = 2560
        usCRC(25) = 51905
        usCRC(26) = 52097
        usCRC(27) = 2880
        usCRC(28) = 51457
        usCRC(29) = 2496
        usCRC(30) = 2176
        usCRC(31) = 51265
        usCRC(32) = 55297
        usCRC(33) = 6336
        usCRC(34) = 6528
        usCRC(35) = 55617
        usCRC(36) = 6912
        usCRC(37) = 56257
        usCRC(38) = 55937
        usCRC(39) = 6720
        usCRC(40) = 7680
        usCRC(41) = 57025
        usCRC(42) = 57217
        usCRC(43) = 8000
        usCRC(44) = 56577
        usCRC(45) = 7616
        usCRC(46) = 7296
        usCRC(47) = 56385
        usCRC(48) = 5120
        usCRC(49) = 54465
        usCRC(50) = 54657
        usCRC(51) = 5440
        usCRC(52) = 55041
        usCRC(53) = 6080
        usCRC(54) = 5760
        usCRC(55) = 54849
        usCRC(56) = 53761
        usCRC(57) = 4800
        usCRC(58) = 4992
        usCRC(59) = 54081
        usCRC(60) = 4352
        usCRC(61) = 53697
        usCRC(62) = 53377
        usCRC(63) = 4160
        usCRC(64) = 61441
        usCRC(65) = 12480
        usCRC(66) = 12672
        usCRC(67) = 61761
        usCRC(68) = 13056
        usCRC(69) = 62401
        usCRC(70) = 62081
        usCRC(71) = 12864
        usCRC(72) = 13824
        usCRC(73) = 63169
        usCRC(74) = 63361
        usCRC(75) = 14144
        usCRC(76) = 62721
        usCRC(77) = 13760
        usCRC(78) = 13440
        usCRC(79) = 62529
        usCRC(80) = 15360
        usCRC(81) = 64705
        usCRC(82) = 64897
        usCRC(83) = 15680
        usCRC(84) = 65281
        usCRC(85) = 16320
        usCRC(86) = 16000
        usCRC(87) = 65089
        usCRC(88) = 64001
        usCRC(89) = 15040
        usCRC(90) = 15232
        usCRC(91) = 64321
        usCRC(92) = 14592
        usCRC(93) = 63937
        usCRC(94) = 63617
        usCRC(95) = 14400
        usCRC(96) = 10240
        usCRC(97) = 59585
        usCRC(98) = 59777
        usCRC(99) = 10560
        usCRC(100) = 60161
        usCRC(101) = 11200
        usCRC(102) = 10880
        usCRC(103) = 59969
        usCRC(104) = 60929
        usCRC(105) = 11968
        usCRC(106) = 12160
        usCRC(107) = 61249
        usCRC(108) = 11520
        usCRC(109) = 60865
        usCRC(110) = 60545
        usCRC(111) = 11328
        usCRC(112) = 58369
        usCRC(113) = 9408
        usCRC(114) = 9600
        usCRC(115) = 58689
        usCRC(116) = 9984
        usCRC(117) = 59329
        usCRC(118) = 59009
        usCRC(119) = 9792
        usCRC(120) = 8704
        usCRC(121) = 58049
        usCRC(122) = 58241
        usCRC(123) = 9024
        usCRC(124) = 57601
        usCRC(125) = 8640
        usCRC(126) = 8320
        usCRC(127) = 57409
        usCRC(128) = 40961
        usCRC(129) = 24768
        usCRC(130) = 24960
        usCRC(131) = 41281
        usCRC(132) = 25344
        usCRC(133) = 41921
        usCRC(134) = 41601
        usCRC(135) = 25152
        usCRC(136) = 26112
        usCRC(137) = 42689
        usCRC(138) = 42881
        usCRC(139) = 26432
        usCRC(140) = 42241
        usCRC(141) = 26048
        usCRC(142) = 25728
        usCRC(143) = 42049
        usCRC(144) = 27648
        usCRC(145) = 44225
        usCRC(146) = 44417
        usCRC(147) = 27968
        usCRC(148) = 44801
        usCRC(149) = 28608
        usCRC(150) = 28288
        usCRC(151) = 44609
        usCRC(152) = 43521
        usCRC(153) = 27328
        usCRC(154) = 27520
        usCRC(155) = 43841
        usCRC(156) = 26880
        usCRC(157) = 43457
        usCRC(158) = 43137
        usCRC(159) = 26688
        usCRC(160) = 30720
        usCRC(161) = 47297
        usCRC(162) = 47489
        usCRC(163) = 31040
        usCRC(164) = 47873
        usCRC(165) = 31680
        usCRC(166) = 31360
        usCRC(167) = 47681
        usCRC(168) = 48641
        usCRC(169) = 32448
        usCRC(170) = 32640
        usCRC(171) = 48961
        usCRC(172) = 32000
        usCRC(173) = 48577
        usCRC(174) = 48257
        usCRC(175) = 31808
        usCRC(176) = 46081
        usCRC(177) = 29888
        usCRC(178) = 30080
        usCRC(179) = 46401
        usCRC(180) = 30464
        usCRC(181) = 47041
        usCRC(182) = 46721
        usCRC(183) = 30272
        usCRC(184) = 29184
        usCRC(185) = 45761
        usCRC(186) = 45953
        usCRC(187) = 29504
        usCRC(188) = 45313
        usCRC(189) = 29120
        usCRC(190) = 28800
        usCRC(191) = 45121
        usCRC(192) = 20480
        usCRC(193) = 37057
        usCRC(194) = 37249
        usCRC(195) = 20800
        usCRC(196) = 37633
        usCRC(197) = 21440
        usCRC(198) = 21120
        usCRC(199) = 37441
        usCRC(200) = 38401
        usCRC(201) = 22208
        usCRC(202) = 22400
        usCRC(203) = 38721
        usCRC(204) = 21760
        usCRC(205) = 38337
        usCRC(206) = 38017
        usCRC(207) = 21568
        usCRC(208) = 39937
        usCRC(209) = 23744
        usCRC(210) = 23936
        usCRC(211) = 40257
        usCRC(212) = 24320
        usCRC(213) = 40897
        usCRC(214) = 40577
        usCRC(215) = 24128
        usCRC(216) = 23040
        usCRC(217) = 39617
        usCRC(218) = 39809
        usCRC(219) = 23360
        usCRC(220) = 39169
        usCRC(221) = 22976
        usCRC(222) = 22656
        usCRC(223) = 38977
        usCRC(224) = 34817
        usCRC(225) = 18624
        usCRC(226) = 18816
        usCRC(227) = 35137
        usCRC(228) = 19200
        usCRC(229) = 35777
        usCRC(230) = 35457
        usCRC(231) = 19008
        usCRC(232) = 19968
        usCRC(233) = 36545
        usCRC(234) = 36737
        usCRC(235) = 20288
        usCRC(236) = 36097
        usCRC(237) = 19904
        usCRC(238) = 19584
        usCRC(239) = 35905
        usCRC(240) = 17408
        usCRC(241) = 33985
        usCRC(242) = 34177
        usCRC(243) = 17728
        usCRC(244) = 34561
        usCRC(245) = 18368
        usCRC(246) = 18048
        usCRC(247) = 34369
        usCRC(248) = 33281
        usCRC(249) = 17088
        usCRC(250) = 17280
        usCRC(251) = 33601
        usCRC(252) = 16640
        usCRC(253) = 33217
        usCRC(254) = 32897
        usCRC(255) = 16448
    End Sub

    ''' <summary>
    ''' Reads the byte at the 1-based position flFilePointer into io_vByte and returns True. Once
    ''' the position passes the stream length, it returns False and sets fbEOF. The pointer moves on
    ''' every call, so repeated calls step through the stream one byte at a time.
    ''' </summary>
    Public Function ReadFile(ByRef i_fs As FileStream, ByRef io_vByte As Byte) As Boolean
        On Error Resume Next
        Dim btmp As Byte

        ' With flFilePointer = 1 the offset is 0. A 10-byte stream gives offsets 0 through 9, and
        ' the eleventh call (offset 10 >= length 10) lands here.
        If (flFilePointer - 1) >= i_fs.Length Then
            fbEOF = True
            ReadFile = False
        Else
            'Point to the Byte to read
            i_fs.Seek((flFilePointer - 1), SeekOrigin.Begin)
            btmp = i_fs.ReadByte()
            If btmp = -1 Then
                If Err.Number = 5 Then fbEOF = True
                ReadFile = False
            Else
                io_vByte = btmp
                ReadFile = True
                ' The bar value is flProgressSetPoint plus the pointer plus one; set point 100 and
                ' pointer 5 give 106. DoEvents keeps the form responsive during long reads.
                ProgressBar1.Value = (flProgressSetPoint + flFilePointer + 1)
                ProgressBar1.Update()
                Application.DoEvents()
            End If
        End If
        ' Errors raised under On Error Resume Next are cleared here, so the caller sees a clean
        ' Err state.
        Err.Clear()

        ' The increment runs after both outcomes, including the end-of-stream case.
        flFilePointer = (flFilePointer + 1)

    End Function

    'Outputs Loaded data out to Excel
    Public Function WriteExcelLine(ByRef io_lLineCount As Integer, ByRef i_sgMonitorID As String, ByRef i_dDateTime As Date, ByRef i_sgSensorID As String, ByRef i_sgPosition As String, ByRef i_sgPressure As String, ByRef i_iTemp As Short, ByRef i_sgRefPress As String, ByRef i_sgFault As String, ByRef i_sgSignal As Object, ByRef i_iPosIndex As Integer) As Boolean
        On Error GoTo L_Err
        Dim sgTemp As String

        ' Stores one reading in row io_lLineCount of farrAllData(i_iPosIndex), one column per IX_
        ' index, and saves the date in fdEndDate for the GUI.
        If Len(i_dDateTime.ToString) > 0 Then
            'Save this date for later (to Update the GUI)
            fdEndDate = i_dDateTime
            ' For non-PULSE data, pressure "250" or "254" becomes blank with fault "No Data", and
            ' "251" becomes blank with "Unused". A temperature or reference pressure above 249 is
            ' blanked, so 250 is cleared and 249 is kept.
            If fbPulseImport = False Then
                'Clear out data that are flagged
                Select Case i_sgPressure
                    Case "250", "254"
                        i_sgPressure = ""
                        i_sgFault = "No Data"
                    Case "251"
                        i_sgPressure = ""
                        i_sgFault = "Unused"
                    Case Else   'Strip the possible trailing null characters
                        i_sgPressure = Trim(i_sgPressure)
                        i_sgFault = Trim(i_sgFault)
                End Select
                If i_iTemp > 249 Then
                    sgTemp = ""
                Else
                    sgTemp = i_iTemp
                End If
                ' If the reference pressure text does not convert to a Short, control goes to
                ' L_Err and the function returns False without writing the row.
                If CShort(i_sgRefPress) > 249 Then
                    i_sgRefPress = ""
                End If
            Else
                'PULSE Pro data
                If i_sgPressure = "255" OrElse i_sgPressure = "254" OrElse i_sgPressure.Length = 0 Then
                    i_sgPressure = ""
                    If i_sgFault.Length = 0 Then
                        i_sgFault = "No Data"
                    End If
                Else
                    i_sgPressure = StrPad(i_sgPressure, " ", 3, True)
                End If

                ' This test includes 249, unlike the non-PULSE branch, so a temperature of exactly
                ' 249 is blanked only for PULSE data.
                If i_iTemp >= 249 Then
                    sgTemp = ""
                Else
                    sgTemp = i_iTemp
                End If

                If i_sgRefPress = "255" OrElse i_sgRefPress = "254" Then
                    i_sgRefPress = ""
                End If
                ' The signal goes through StrPad with width 2 here and is trimmed again when
                ' stored below.
                i_sgSignal = StrPad(i_sgSignal, " ", 2, True)
            End If

            ' Excel versions above 12 receive the Date value itself. Older versions get the
            ' general "g" date-time string, whose layout follows the current culture.
            If fsgXLVersion > 12 Then
                farrAllData(i_iPosIndex)(io_lLineCount, IX_TIME) = i_dDateTime
            Else
                farrAllData(i_iPosIndex)(io_lLineCount, IX_TIME) = i_dDateTime.ToString("g")
            End If

            ' With the "PSI" setting, pressures are stored as received. Any other setting converts
            ' them with PSItoBAR(…, 2), and the reference pressure below follows the same rule.
            If fsgPressureUnit = "PSI" Then
                farrAllData(i_iPosIndex)(io_lLineCount, IX_PRESSURE) = i_sgPressure
            Else
                farrAllData(i_iPosIndex)(io_lLineCount, IX_PRESSURE) = PSItoBAR(i_sgPressure, 2)
            End If
            ' The conversion is chosen by the exact text of fsgTempUnit. Any other setting stores
            ' the temperature unchanged.
            If fsgTempUnit = "Convert C to F" Then
                farrAllData(i_iPosIndex)(io_lLineCount, IX_TEMP) = DegreesCtoF(sgTemp, 0)
            ElseIf fsgTempUnit = "Convert F to C" Then
                farrAllData(i_iPosIndex)(io_lLineCount, IX_TEMP) = DegreesFtoC(sgTemp, 0)
            Else
                farrAllData(i_iPosIndex)(io_lLineCount, IX_TEMP) = sgTemp
            End If
            farrAllData(i_iPosIndex)(io_lLineCount, IX_FAULT) = i_sgFault
            If fsgPressureUnit = "PSI" Then
                farrAllData(i_iPosIndex)(io_lLineCount, IX_REFPRESS) = Trim(i_sgRefPress)
            Else
                farrAllData(i_iPosIndex)(io_lLineCount, IX_REFPRESS) = PSItoBAR(Trim(i_sgRefPress), 2)
            End If
            farrAllData(i_iPosIndex)(io_lLineCount, IX_SIGNAL) = Trim(i_sgSignal)
            ' The row count moves only when a row is written, so it keeps pointing at the next
            ' free row.
            io_lLineCount = (io_lLineCount + 1)
        End If
        WriteExcelLine = True
        Exit Function
L_Err:
        ' Every failure lands here. If the row count has passed MAX_DATA_ROWS the user is told the
        ' file is too large; otherwise the assert flags the error in debug builds. Either way the
        ' function returns False.
        If io_lLineCount > MAX_DATA_ROWS Then
            MsgBox("Your data file contains too much data for this program. Please report this problem to QUALALIA", MsgBoxStyle.Information, Me.Text)
        Else
            Debug.Assert(False)
        End If
        WriteExcelLine = False
        Exit Function
        Resume
    End Function

    'Outputs one data line to the CSV export file
    Public Function WriteCSVLine(ByRef MonID As String, ByRef mo As String, ByRef dy As String,
                             ByRef up_yr As Short, ByRef time As String, ByRef serno As String, ByRef tire As String,
                             ByRef sgPressure As String, ByRef temp As Short, ByRef refpres As String,
                             ByRef sgFault As Object, ByRef sgSignal As Object, ByRef o_sgERRmsg As String) As Boolean
        ' Formats one reading into a fixed-width, comma-separated line and writes it to fCSVFile.
        ' If any step fails, it returns False with the error text and number in o_sgERRmsg.
        On Error GoTo L_Err
        Dim OutStr As String

        ' A month or day of zero marks an empty record. The line is skipped, but the function
        ' still returns True.
        If mo <> 0 And dy <> 0 Then
            OutStr = StrPad(MonID, " ", 5, True) & ","
            ' Each date part is padded to at least two digits: month "3", day "7" and year 24 give
            ' "03/07/24". The year is not cut, so 2024 prints as "2024".
            OutStr = OutStr & VB6.Format(mo, "00") & "/" & VB6.Format(dy, "00") & "/" & VB6.Format(up_yr, "00") & ","
            OutStr = OutStr & time & ","
            OutStr = OutStr & StrPad(serno, " ", 8, True) & ","
            OutStr = OutStr & StrPad(tire, " ", 2, True) & ","
            OutStr = OutStr & sgPressure & ","
            ' Blank fields keep the column width. A temperature above 249 becomes four spaces, and
            ' a missing or above-249 reference pressure becomes three spaces, matching the widths
            ' used for valid values.
            If temp > 249 Then
                OutStr = OutStr & "    ,"
            Else
                OutStr = OutStr & StrPad(CStr(temp), " ", 4, True) & ","
            End If
            If refpres.Length = 0 Then
                OutStr = OutStr & "   ,"
            Else
                ' CInt runs only on non-empty text. Text that does not convert raises an error,
                ' which is handled at L_Err.
                If CInt(refpres) > 249 Then
                    OutStr = OutStr & "   ,"
                Else
                    OutStr = OutStr & StrPad(refpres, " ", 3, True) & ","
                End If
            End If
            OutStr = OutStr & StrPad(sgFault, " ", 3, True) & ","
            OutStr = OutStr & StrPad(sgSignal, " ", 2, True)
            fCSVFile.WriteLine(OutStr)
        End If
        WriteCSVLine = True
        Exit Function
L_Err:
        o_sgERRmsg = Err.Description & "(" & Trim(Err.Number) & ")"
        WriteCSVLine = False
        Exit Function
        Resume
    End Function

    ''' <summary>
    ''' Downloads the device data through SerialPort1, packet by packet, into a new temporary file
    ''' named in fsgImportFile. Returns True only when the transfer reached end-of-transmission with
    ''' no failure and no cancel; otherwise io_sgMSG gets the reason.
    ''' </summary>
    Private Function DownloadToAP3File_SR(ByRef io_sgMSG As String) As Boolean
        On Error GoTo L_Err
        Dim bBlockOK As Boolean
        Dim usLastStatus As Object 'This variable serves two purposes:
        'In the S.E.R (Small External Ram) situation, this variable pulls double duty as both status and the command to the device(software did not use control characters to communicate)
        'In the I.R. (Internal Ram) situation, this variable serves only as status (Communication is hardware based using control characters)
        Dim pkt0, pkt As Short
        Dim arrCRC() As Byte
        Dim lStartPos As Long
        Dim iMaxAttempts, iAttempt_NoData, iAttempt_BadData, iAttempt_BadCRC As Short
        Dim sgFileContents As String
        Dim MSComm As SerialPort
        Dim fsAP3 As StreamWriter

        ' After each SendAndReceive the loop reads the reply from farrBuff, with fBuffSize as the
        ' index of its last byte. fvPacketBuffer gathers the current packet's payload.
        fvPacketBuffer = DBNull.Value
        ReDim farrBuff(BUFF_SIZE)

        'Zero Based
        fBuffSize = 0

        fbEOT = False    'Responsibility of each routine

        bBlockOK = True

        ' Counters start at 1 and the transfer aborts when one reaches iMaxAttempts, so the first
        ' block gets 9 retries of each kind. A good block resets the CRC and data counters to 0,
        ' which gives later blocks 10 retries. The no-data counter is never reset.
        iMaxAttempts = 10
        iAttempt_NoData = 1
        iAttempt_BadCRC = 1
        iAttempt_BadData = 1

        mbus_FillCRCTable()

        MSComm = SerialPort1

        'Open the temporary (unique) S.E.R. data filename created from the TEMP folder
        fsgImportFile = My.Computer.FileSystem.GetTempFileName.Replace(".tmp", ".ap3")
        ' Resume Next lets a constructor failure be caught inline and turned into a message for
        ' the user, instead of jumping to L_Err.
        On Error Resume Next
        fsAP3 = New StreamWriter(fsgImportFile, True, fEncoding)
        If Err.Number <> 0 Then
            On Error GoTo L_Err
            Err.Clear()
            bBlockOK = False
            io_sgMSG = "Unable to the created temporary file '" & fsgImportFile & "' used for data import"
        Else
            On Error GoTo L_Err

            pkt = 1

            ' The first reply gets a large timeout. It drops to 1000 once a byte of 1 or 2 arrives
            ' and stays there.
            fiTimeout = 10000    'Allow MUCH more initial time
            flStartTicks = GetTickCount

            ' The letter C is sent first to start the transfer. After that, usLastStatus carries
            ' the ACK or NAK chosen for the previous reply and is sent at the top of the next
            ' pass. Every pass either sets a new status or ends the loop.
            usLastStatus = Asc("C")   'Start the Xmission for 1.07+(useing S.E.R. routine)
            Do Until (fbEOT Or fbCancelDownload Or bBlockOK = False)
                If usLastStatus <> Nothing Then
                    SendAndReceive(SerialPort1, Chr(usLastStatus), False, False)
                    usLastStatus = Nothing    'Clear it out because it will become the STATUS
                End If

                ' Only a one-byte reply that is not EOT counts as no data and is answered with
                ' NAK. A reply with fBuffSize of -1 fails this test and goes to the checks below.
                If fBuffSize <> BUFF_SIZE And (fBuffSize = 0 And farrBuff(0) <> EOT) Then
                    If iAttempt_NoData < iMaxAttempts Then
                        iAttempt_NoData = (iAttempt_NoData + 1)
                        usLastStatus = NAK
                    Else
                        usLastStatus = NAK
                        fbEOT = True
                        bBlockOK = False
                        io_sgMSG = "No data received from device. Retried " & iAttempt_NoData & " times. Aborting"
                    End If
                Else
                    'Device sent in the EOT to shutdown the Xmission??
                    If farrBuff(0) = EOT Then
                        fbEOT = True
                        usLastStatus = ACK
                    ElseIf farrBuff(0) = 1 Or farrBuff(0) = 2 Then
                        'THIS packet was a Prompt/S.E.R. status - For downloading only (SPECIAL CASE - Single Byte)
                        fiTimeout = 1000    'Allow LESS time
                        bBlockOK = True
                    ElseIf fBuffSize = 1 And farrBuff(0) = Asc(vbCr) And farrBuff(1) = Asc(vbLf) Then
                        'Is just a Carriage Return/ Line Feed - exit loop
                        fbEOT = True
                        usLastStatus = ACK
                    Else
                        'Not P/H/<CR><LF>, must be unexpected data
                        bBlockOK = False
                        ' fBuffSize is -1 when nothing arrived; otherwise the reply is unexpected.
                        If fBuffSize < 0 Then
                            io_sgMSG = "The 'data buffer' is empty. Aborting."
                        Else
                            io_sgMSG = "Unexpected data received from device. Aborting."
                        End If
                    End If

                    If bBlockOK And Not fbEOT Then
                        'uchar 0 = '$' (Command - OS usually)
                        'uchar 1 = Packet Counter
                        'uchar 2 = Length (Without uchar(0) through checksum)
                        pkt0 = farrBuff(1)
                        ' The counter byte wraps at 256, so packet 257 is expected with counter 1.
                        ' Any mismatch, including a resent copy of the previous packet, is
                        ' answered with NAK.
                        If pkt0 <> (pkt And 255) Then
                            If iAttempt_BadData < iMaxAttempts Then
                                iAttempt_BadData = (iAttempt_BadData + 1)
                                usLastStatus = NAK   'Ask Device to re-send
                            Else
                                usLastStatus = NAK
                                fbEOT = True
                                bBlockOK = False
                                io_sgMSG = "Unexpected data packet received from device. Retried " & iAttempt_BadData & " times. Aborting."
                            End If
                        Else    'Good Block
                            ' The payload is bytes 3 through fBuffSize-2, and the last two bytes
                            ' hold the CRC. For example, with fBuffSize 10 the payload is bytes 3
                            ' to 8 and the CRC is in bytes 9 and 10.
                            Dim iFileLen As Short = farrBuff(2)
                            fvPacketBuffer = DBNull.Value
                            sgFileContents = Nothing

                            'Doesn't copy the header bytes (cmd, packet number and length)
                            For lStartPos = 3 To ((fBuffSize - 2))
                                sgFileContents = sgFileContents & fEncoding.GetString(farrBuff, lStartPos, 1)
                                fvPacketBuffer = fvPacketBuffer & fEncoding.GetString(farrBuff, lStartPos, 1)
                            Next
                            ' The CRC is computed over the payload as re-encoded with fEncoding,
                            ' the same encoding the writer uses for the file.
                            arrCRC = fEncoding.GetBytes(fvPacketBuffer)

                            ' The received CRC is read high byte first: last bytes 18 and 52 give
                            ' 18*256+52 = 4660, which must equal CRC16test of the payload.
                            If CRC16test(arrCRC) = (farrBuff(fBuffSize - 1) * 256 + farrBuff(fBuffSize)) Then
                                ' Only blocks that pass the CRC are appended to the file, and only
                                ' then does the expected packet number advance.
                                fsAP3.Write(fvPacketBuffer)
                                pkt = (pkt + 1)
                                iAttempt_BadCRC = 0   'Reset CRC error retries
                                iAttempt_BadData = 0  'Reset data import retries

                                usLastStatus = ACK
                            Else
                                If iAttempt_BadCRC < iMaxAttempts Then
                                    iAttempt_BadCRC = (iAttempt_BadCRC + 1)
                                    usLastStatus = NAK
                                Else
                                    usLastStatus = NAK
                                    fbEOT = True
                                    bBlockOK = False
                                    io_sgMSG = "Data integrity check failed " & iAttempt_BadCRC & " times. Aborting!"
                                End If
                            End If  'Bad CRC result
                        End If  'Good Block
                    End If
                End If  'No DATA from device
            Loop

            ' After a clean end the final ACK is sent. If the loop stopped for another reason, the
            ' result is forced to False and a default message is used unless one was already set.
            ' A cancel skips both.
            If Not fbCancelDownload Then
                If bBlockOK And fbEOT Then
                    usLastStatus = ACK  'Ack last data
                    SendAndReceive(SerialPort1, Chr(usLastStatus), False, True)
                Else
                    bBlockOK = False
                    If Len(io_sgMSG) = 0 Then io_sgMSG = "The Data Import failed"
                End If
            End If
            ' Three CAN bytes go out after every transfer, cancelled or not. Then the input is
            ' discarded, the port is closed and the mode is reset to COMM_NONE.
            SendAndReceive(SerialPort1, Chr(CAN), True, True)
            SendAndReceive(SerialPort1, Chr(CAN), True, True)
            SendAndReceive(SerialPort1, Chr(CAN), True, True)
            MSComm.DiscardInBuffer()
            MSComm.Close()

            fiCommMode = COMM_NONE
        End If

        ' The writer is closed here so the file can be reopened for the interval patch below.
        If Not fsAP3 Is Nothing Then fsAP3.Close()

        ' The patch runs only after a successful, uncancelled download, and only when an interval
        ' value is set.
        If bBlockOK And Not fbCancelDownload Then
            If Len(fsgInterval) > 0 Then
                'Goto offset 1022 and put in the new interval value (1022 = LOW ORDER BYTE)
                Dim arr1(0) As Byte
                ' fsgInterval must convert to 0..255 to fit in a Byte; otherwise the error handler
                ' runs, before the file is opened, and the function returns False.
                arr1(0) = CShort(fsgInterval)
                Dim fs As New FileStream(fsgImportFile, FileMode.OpenOrCreate, FileAccess.Write)
                ' The writer is opened without truncation, so only this single byte changes.
                fs.Position = 1022
                fs.Write(arr1, 0, arr1.Length)
                fs.Close()
            End If
        End If

        MSComm = Nothing

        DownloadToAP3File_SR = bBlockOK
        Exit Function
L_Err:
        ' Errors are logged with gnErrWhere, the file and port are closed, and the function
        ' returns its default value, False.
        Call gnErrWhere("DownloadToAP3File_SR()", Nothing, "")
        If Not fsAP3 Is Nothing Then fsAP3.Close()
        If Not MSComm Is Nothing Then MSComm.Close()
        Exit Function
        Resume
    End Function
    ''' <summary>
    ''' Puts the device into ready mode through SetToReadyMode when cboCommPort has a port, and
    ''' records the result in fiCommMode as COMM_READY or COMM_NONE. Any message from SetToReadyMode
    ''' is kept; a default is used only when it left io_sgMSG empty.
    ''' </summary>
    Public Function InitializeDevice(ByVal i_MSComm As SerialPort, Optional ByRef io_sgMSG As String = "") As Boolean
        On Error GoTo L_Error

        If Not (cboCommPort.Text = "") Then
            'Try Mode 1 Now. If does not work, Abort with messageToUSER
            InitializeDevice = SetToReadyMode(i_MSComm, io_sgMSG)
            If InitializeDevice = True Then
                fiCommMode = COMM_READY
            Else
                fiCommMode = COMM_NONE
                If Len(io_sgMSG) = 0 Then io_sgMSG = "Unable to properly initialize the ZenteNor device"
            End If
        Else
            InitializeDevice = False
            io_sgMSG = "Unable to initialize the device (No COM port specified). Please specify the COM Port in the Settings"
        End If

        Exit Function
L_Error:
        Call gnErrWhere("InitializeDevice()", Nothing, "")
        ' Errors are logged with gnErrWhere; fiCommMode is not updated on this path.
        Return False
    End Function
    ''' <summary>
    ''' Returns the text after "Extra Status Storage is " in fsgDeviceMenu, up to the next CR and
    ''' trimmed, or an empty string when it is not found. Failure messages are shown in a message
    ''' box, not returned. With i_bRefetch False, the menu text already in fsgDeviceMenu is searched
    ''' without contacting the device.
    ''' </summary>
    Public Function GetExtraStatus(ByVal i_MSComm As SerialPort, Optional i_bRefetch As Boolean = True) As String
        On Error GoTo L_Err
        GetExtraStatus = ""
        Dim bBlockOK As Boolean
        Dim iStart, iEnd As Short
        Dim sgMSG As String = ""

        bBlockOK = True

        'Optionally, Refetch The Device Menu Configuration at READY mode
        If i_bRefetch Then
            ' If re-initialising fails, the search is skipped and the message from
            ' InitializeDevice is shown, or a default one if it gave none.
            If Not InitializeDevice(i_MSComm, sgMSG) Then
                bBlockOK = False
                If Len(sgMSG) = 0 Then sgMSG = "Unable to determine current Extra Status. Expected prompt not returned"
            End If
        End If

        If bBlockOK Then
            iStart = InStr(fsgDeviceMenu, "Extra Status Storage is ")
            If iStart > 0 Then
                iStart = iStart + Len("Extra Status Storage is ")
                ' iEnd holds the position of the CR. For "...is ON" followed by CR,
                ' the CR sits at iStart + 2, so Mid returns "ON".
                iEnd = InStr(iStart, fsgDeviceMenu, vbCr)
                If iEnd > 0 Then
                    GetExtraStatus = Trim(Mid(fsgDeviceMenu, iStart, iEnd - iStart))
                Else
                    sgMSG = "Unable to determine current Extra Status. Setting not found"
                End If
            Else
                sgMSG = "Unable to determine current Extra Status. Setting not found"
            End If
        End If

        If Len(sgMSG) > 0 Then MsgBox(sgMSG, MsgBoxStyle.Information, Me.Text)
        Exit Function
L_Err:
        ' Errors are logged with gnErrWhere and the caller gets an empty string, the same as when
        ' the setting is not found.
        Call gnErrWhere("GetExtraStatus()", Nothing, "")
        GetExtraStatus = ""
        Exit Function
        Resume
    End Function

End Class
