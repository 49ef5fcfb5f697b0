' Stand-in for the AlphaFS library's Alphaleonis.Win32.Filesystem.Directory, written for this
' project: under Mono, AlphaFS's calls go to kernel32 and fail. Each member maps the Windows path it
' is given (see NativePath.vb) and does the work through System.IO; listings give entries back in
' the caller's form (GetFiles("C:\tmp\src") gives "C:\tmp\src\a.txt"), sorted by name as NTFS lists.
Imports IO = System.IO

Namespace Alphaleonis.Win32.Filesystem

    Public NotInheritable Class Directory

        Private Sub New()
        End Sub

        Public Shared Function Exists(path As String) As Boolean
            Try
                Return IO.Directory.Exists(NativePath.ToNative(path))
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Shared Sub CreateDirectory(path As String)
            IO.Directory.CreateDirectory(NativePath.ToNative(path))
        End Sub

        ''' <summary>Removes an empty folder (IOException when it is not empty).</summary>
        Public Shared Sub Delete(path As String)
            IO.Directory.Delete(NativePath.ToNative(path))
        End Sub

        Public Shared Function GetFiles(path As String) As String()
            Return InCallerForm(path, IO.Directory.GetFiles(NativePath.ToNative(path)))
        End Function

        Public Shared Function GetDirectories(path As String) As String()
            Return InCallerForm(path, IO.Directory.GetDirectories(NativePath.ToNative(path)))
        End Function

        Private Shared Function InCallerForm(path As String, nativeEntries As String()) As String()
            Dim names As New List(Of String)(nativeEntries.Length)
            For Each entry As String In nativeEntries
                names.Add(IO.Path.GetFileName(entry))
            Next
            names.Sort(StringComparer.OrdinalIgnoreCase)
            Dim result(names.Count - 1) As String
            For i As Integer = 0 To names.Count - 1
                result(i) = NativePath.Join(path, names(i))
            Next
            Return result
        End Function

    End Class

End Namespace
