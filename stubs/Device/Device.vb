' Stand-in for the tyre-pressure monitor (the device): answers the program's serial dialogue as ../shared/FORMATS.md
' describes it, on stdin/stdout, which start.sh ties to a pty with socat. Its memory is the .ap3 file named as the
' argument (header and readings); an erase writes the file back with the header alone.
Imports System.IO
Imports System.Globalization

Module Device
    Private fsOut As Stream = Console.OpenStandardOutput()

    Sub Main(ByVal arrArgs() As String)
        Dim sgFile As String = arrArgs(0)
        Dim arrMem() As Byte = File.ReadAllBytes(sgFile)
        Dim fsIn As Stream = Console.OpenStandardInput()
        Dim iPeriod As Integer = arrMem(1022) + 256 * arrMem(1023)
        Dim bExtra As Boolean = arrMem.Length > 1024 AndAlso arrMem(1024) = 2
        Dim tsOffset As TimeSpan = TimeSpan.Zero
        Dim bReady As Boolean, sgMode As String = "", sgDigits As String = ""
        Dim iPkt As Integer, iPkts As Integer, iByte As Integer
        If iPeriod = 0 Then iPeriod = 5
        iByte = fsIn.ReadByte()
        Do While iByte >= 0
            Dim c As String = ChrW(iByte)
            If iPkt > 0 And (iByte = 6 Or iByte = 21) Then
                ' Download: ACK asks for the next packet, NAK for the same again; the ACK after EOT ends it
                If iByte = 6 Then iPkt += 1
                If iPkt <= iPkts Then
                    SendPacket(arrMem, iPkt)
                ElseIf iPkt = iPkts + 1 Then
                    fsOut.WriteByte(4) : fsOut.Flush()
                Else
                    iPkt = 0
                End If
            ElseIf (sgMode = "T" Or sgMode = "P") And Char.IsDigit(c) Then
                sgDigits &= c
                If sgMode = "T" And sgDigits.Length = 12 Then
                    tsOffset = DateTime.ParseExact(sgDigits, "yyMMddHHmmss", CultureInfo.InvariantCulture) - Now
                    sgMode = ""
                ElseIf sgMode = "P" And sgDigits.Length = 2 Then
                    iPeriod = CInt(sgDigits)
                    sgMode = ""
                End If
            ElseIf sgMode = "E" And c = "Y" Then
                ReDim Preserve arrMem(1023)
                File.WriteAllBytes(sgFile, arrMem)
                sgMode = ""
                Send("Done")
            Else
                iPkt = 0
                sgMode = ""
                sgDigits = ""
                Select Case c
                    Case vbCr
                        If bReady Then
                            Send("Monitor " & System.Text.Encoding.ASCII.GetString(arrMem, 0, 5) & vbCrLf &
                                 "Current Logging Period = " & iPeriod.ToString("00") & " minutes" & vbCrLf &
                                 "Extra Status Storage is " & If(bExtra, "On", "Off") & vbCrLf &
                                 "Current system clock YY/MM/DD HH:MM:SS = " & (Now + tsOffset).ToString("yy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture))
                        Else
                            Send("Ready.")
                        End If
                        bReady = Not bReady
                    Case "T"
                        sgMode = c
                        Send("Enter YYMMDDHHMMSS")
                    Case "P"
                        sgMode = c
                        Send("Enter new period 01-99")
                    Case "S"
                        bExtra = Not bExtra
                        Send(If(bExtra, "On", "Off"))
                    Case "E"
                        sgMode = c
                        Send("Enter Y to confirm erase!")
                    Case "C"
                        ' The header is packet 1, then the readings in blocks of 1024
                        iPkts = (arrMem.Length + 1023) \ 1024
                        iPkt = 1
                        SendPacket(arrMem, iPkt)
                End Select
            End If
            iByte = fsIn.ReadByte()
        Loop
    End Sub

    Private Sub Send(ByVal sgText As String)
        Dim arrOut() As Byte = System.Text.Encoding.GetEncoding(28591).GetBytes(sgText & vbCrLf)
        fsOut.Write(arrOut, 0, arrOut.Length)
        fsOut.Flush()
    End Sub

    ' [2][packet number][low byte of the data length][data][CRC high][CRC low], CRC-16 poly &H1021, start 0
    Private Sub SendPacket(ByVal arrMem() As Byte, ByVal iPkt As Integer)
        Dim iStart As Integer = (iPkt - 1) * 1024, iLen As Integer = Math.Min(1024, arrMem.Length - iStart)
        Dim arrOut(iLen + 4) As Byte, iCrc As Integer = 0
        arrOut(0) = 2
        arrOut(1) = iPkt And 255
        arrOut(2) = iLen And 255
        Array.Copy(arrMem, iStart, arrOut, 3, iLen)
        For i As Integer = 3 To iLen + 2
            iCrc = iCrc Xor (CInt(arrOut(i)) << 8)
            For iBit As Integer = 1 To 8
                iCrc = If((iCrc And &H8000) <> 0, (iCrc << 1) Xor &H1021, iCrc << 1) And &HFFFF
            Next
        Next
        arrOut(iLen + 3) = iCrc >> 8
        arrOut(iLen + 4) = iCrc And 255
        fsOut.Write(arrOut, 0, arrOut.Length)
        fsOut.Flush()
    End Sub
End Module
