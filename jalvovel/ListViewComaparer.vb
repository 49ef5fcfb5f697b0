''' <summary>Sorts list view rows by the text of one column, ascending or descending.</summary>
Public Class ListViewComaparer
    Implements IComparer

    Private ReadOnly column As Integer
    Private ReadOnly order As SortOrder

    Public Sub New(ByVal column As Integer, ByVal order As SortOrder)
        Me.column = column
        Me.order = order
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        ' String.Compare here is culture-aware and case-sensitive; each argument is converted to
        ' ListViewItem on its way into ColumnText, so the list must hold only list view items.
        Dim result As Integer = String.Compare(ColumnText(x), ColumnText(y))
        If order = SortOrder.Descending Then Return -result
        Return result
    End Function

    Private Function ColumnText(ByVal item As ListViewItem) As String
        ' A row with fewer subitems than the column counts as empty text, so it sorts first when
        ' ascending.
        If column >= item.SubItems.Count Then Return ""
        Return item.SubItems(column).Text
    End Function
End Class
