''' <summary>
''' A 1-based list of items, each carrying an ID, a Description and a Tag.
''' </summary>
Public Class MyCollection

    Public Class MyItem
        Public ID As Object
        Public Description As Object
        Public Key As String
        Public Tag As Object
    End Class

    Private flstItems As New List(Of MyItem)

    ''' <summary>
    ''' When True, Add with the Key of an item already held replaces that item.
    ''' </summary>
    Public Property OverwriteExisting As Boolean = True

    Public Sub Add(ByVal i_vID As Object, ByVal i_vDescription As Object, ByVal i_sgKey As String, ByVal i_vTag As Object, Optional ByVal i_vBefore As Object = Nothing)
        Dim oItem As New MyItem With {.ID = i_vID, .Description = i_vDescription, .Key = i_sgKey, .Tag = i_vTag}
        Dim iFound As Integer = flstItems.FindIndex(Function(x) Len(i_sgKey) > 0 AndAlso x.Key = i_sgKey)
        If iFound >= 0 AndAlso OverwriteExisting Then
            flstItems(iFound) = oItem
        ElseIf i_vBefore Is Nothing Then
            flstItems.Add(oItem)
        Else
            flstItems.Insert(CInt(i_vBefore) - 1, oItem)
        End If
    End Sub

    Default Public ReadOnly Property Item(ByVal i_iIndex As Integer) As MyItem
        Get
            Return flstItems(i_iIndex - 1)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return flstItems.Count
        End Get
    End Property

    Public Sub RemoveAll()
        flstItems.Clear()
    End Sub

End Class
