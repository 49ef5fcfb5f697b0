''' <summary>
''' One list of files sent as a unit (type 3 on the list stream, id MyListID): either small files
''' back to back in fileBuffer up to offset, or one big file read and written in place through
''' bigfileStream. On the store, index holds per file: size (8), name index (4), date (8) and the
''' MD5 of the old content (16).
''' </summary>
Public Class FileCache
    Public MyListID As Integer
    Public count As Integer
    Public fileBuffer As Byte()
    Public offset As Integer
    Public index As New IO.MemoryStream
    Public changes As Boolean
    Public bigfile As Boolean
    Public bigFileName As String
    Public bigTargetName As String
    Public bigFileSize As Long
    Public bigFileDateBinary As Long
    Public bigfileStream As New SafeFilestream

    Public Sub Rewind()
        index.Position = 0
    End Sub

    ''' <summary>Closes the big file and drops the index; fileBuffer stays for the caller to check in.</summary>
    Public Sub Clear()
        bigfileStream.Close()
        index = New IO.MemoryStream
    End Sub
End Class
