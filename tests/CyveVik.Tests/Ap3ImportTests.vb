Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' AP3 imports (../shared/FORMATS.md) through the Download/Import menu and the Import button, on files made here.
''' </summary>
Public Class Ap3ImportTests
    Implements IDisposable

    Private ReadOnly fsgFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "Ap3Tests" & Guid.NewGuid().ToString("N"))).FullName

    ' Positions 1, 2 and 9. Kind, YY MM DD hh mm ss, then a position: pressure, temperature, reference, fault, RF.
    Private Shared ReadOnly arrTrip() As Byte = {
        1, 26, 1, 15, 10, 0, 0, 100, 20, 100, 0, 255, 86, 21, 100, 0, 255, 250, 255, 100, 0, 255,
        2, 26, 1, 15, 10, 5, 0, 125, 101, 100, 3, 7, 74, 22, 100, 0, 8, 251, 255, 255, 0, 255, 0}

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(fsgFolder, True)
        File.Delete(Application.StartupPath & "\dl.log")
    End Sub

    ' Monitor M1234, vehicle TRUCK 7, sensor n = 0A00000n, interval 5 minutes, i_arrMask the positions in use.
    Private Function MakeAp3(ByVal i_arrMask() As Byte, ByVal i_arrRecords() As Byte) As String
        Dim arr(1023 + i_arrRecords.Length) As Byte, sgFile As String = Path.Combine(fsgFolder, "trip.ap3")
        Text.Encoding.ASCII.GetBytes("M1234").CopyTo(arr, 0)
        i_arrMask.CopyTo(arr, 5)
        Text.Encoding.ASCII.GetBytes("TRUCK 7         ").CopyTo(arr, 10)
        For i As Integer = 1 To 34
            arr(22 + 4 * i) = &HA
            arr(25 + 4 * i) = i
        Next
        arr(1022) = 5
        i_arrRecords.CopyTo(arr, 1024)
        File.WriteAllBytes(sgFile, arr)
        Return sgFile
    End Function

    <Fact>
    Public Sub MenuImportWritesTheReportAndTheCsv()
        UI.Answers.Enqueue(MakeAp3({3, 1}, arrTrip))
        UI.WithForm(Sub(f)
                        f.cboPressureUnit.Text = "PSI"
                        f.cboTempUnit.Text = "C"
                        UI.CallPrivate(f, "mnuBrowseAP3File_Click", f.mnuBrowseAP3File, EventArgs.Empty)
                    End Sub)
        Console.WriteLine(String.Join(vbLf, UI.Messages))
        Console.WriteLine(File.ReadAllText(Excel.Application.LastReportPath))
        Console.WriteLine(File.ReadAllText(Path.Combine(fsgFolder, "trip.csv")))
    End Sub

End Class
