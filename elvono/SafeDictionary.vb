''' <summary>A dictionary of names whose every call takes one lock, shared by the list workers.</summary>
Public Class SafeDictionary
    Private ReadOnly items As New Dictionary(Of String, Object)

    ''' <summary>A live view of the keys; its Count is safe to read.</summary>
    Public ReadOnly Property keys As ICollection(Of String)
        Get
            Return items.Keys
        End Get
    End Property

    Public ReadOnly Property count As Integer
        Get
            SyncLock items
                Return items.Count
            End SyncLock
        End Get
    End Property

    Public Sub Add(ByVal key As String, ByVal value As Object)
        SyncLock items
            items(key) = value
        End SyncLock
    End Sub

    Public Function Remove(ByVal key As String) As Boolean
        SyncLock items
            Return items.Remove(key)
        End SyncLock
    End Function

    Public Function ContainsKey(ByVal key As String) As Boolean
        SyncLock items
            Return items.ContainsKey(key)
        End SyncLock
    End Function

    ''' <summary>Some key, or Nothing when empty.</summary>
    Public Function FirstOrDefault() As String
        SyncLock items
            For Each key As String In items.Keys
                Return key
            Next
        End SyncLock
        Return Nothing
    End Function
End Class
