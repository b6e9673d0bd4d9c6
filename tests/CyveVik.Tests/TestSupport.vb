Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs a test on a UI thread with a shown frmMain, answers the dialogs the program opens and
''' reaches the form's private members.
''' </summary>
Friend Module UI

    ''' <summary>Title and text of each message box answered, "title: text".</summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>What to answer next: a DialogResult for a message box, a path for a file dialog.
    ''' A message box with nothing queued gets its first button (OK or Yes).</summary>
    Public ReadOnly Answers As New Queue(Of Object)

    Public Sub WithForm(ByVal i_Test As Action(Of CyveVik.frmMain), Optional ByVal i_iSeconds As Integer = 300)
        Dim oError As Exception = Nothing
        Messages.Clear()
        Dim t As New Thread(Sub()
                                Dim tmr As New System.Windows.Forms.Timer With {.Interval = 100}
                                AddHandler tmr.Tick, AddressOf AnswerDialogs
                                tmr.Start()
                                Try
                                    Using f As New CyveVik.frmMain
                                        f.Show()
                                        Application.DoEvents()
                                        i_Test(f)
                                    End Using
                                Catch ex As Exception
                                    oError = ex
                                End Try
                                tmr.Dispose()
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        If Not t.Join(i_iSeconds * 1000) Then Throw New TimeoutException("UI test still running; dialogs: " & String.Join(" | ", Messages))
        Answers.Clear()
        If oError IsNot Nothing Then Throw New Exception(oError.ToString, oError)
    End Sub

    Private Sub AnswerDialogs(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If f.GetType().Name = "MessageBoxForm" Then
                Messages.Add(f.Text & ": " & f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f))
                f.DialogResult = If(Answers.Count > 0 AndAlso TypeOf Answers.Peek() Is DialogResult, Answers.Dequeue(), If(f.Controls.OfType(Of Button).Any(Function(b) b.Text = "Yes"), DialogResult.Yes, DialogResult.OK))
            ElseIf f.GetType().Name = "DialogForm" Then
                Dim sgPath As String = If(Answers.Count > 0 AndAlso TypeOf Answers.Peek() Is String, Answers.Dequeue(), Nothing)
                For Each c As ComboBox In f.Controls.OfType(Of ComboBox).Where(Function(x) x.DropDownStyle = ComboBoxStyle.DropDown)
                    c.Text = sgPath
                Next
                f.Controls.OfType(Of Button).First(Function(b) b.Text = If(sgPath Is Nothing, "Cancel", "Open")).PerformClick()
            End If
        Next
    End Sub

    ''' <summary>Calls a member by name; ByRef arguments come back in i_args.</summary>
    Public Function CallPrivate(ByVal i_oForm As Object, ByVal i_sgName As String, ByVal ParamArray i_args() As Object) As Object
        Return i_oForm.GetType().GetMethod(i_sgName, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(i_oForm, i_args)
    End Function

    Public Function Field(ByVal i_oForm As Object, ByVal i_sgName As String) As Object
        Return i_oForm.GetType().GetField(i_sgName, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(i_oForm)
    End Function

    Public Sub SetField(ByVal i_oForm As Object, ByVal i_sgName As String, ByVal i_oValue As Object)
        i_oForm.GetType().GetField(i_sgName, BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(i_oForm, i_oValue)
    End Sub

End Module
