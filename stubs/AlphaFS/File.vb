' Stand-in for the AlphaFS library's Alphaleonis.Win32.Filesystem.File, written for this project:
' under Mono, AlphaFS's calls go to kernel32 and fail. Each member maps the Windows path it is
' given (see NativePath.vb) and does the work through System.IO.
Imports IO = System.IO

Namespace Alphaleonis.Win32.Filesystem

    Public NotInheritable Class File

        Private Sub New()
        End Sub

        Public Shared Function Exists(path As String) As Boolean
            Try
                Return IO.File.Exists(NativePath.ToNative(path))
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>Opens a file for reading as backup software does: others may go on reading and writing it.</summary>
        Public Shared Function OpenBackupRead(path As String) As IO.FileStream
            Return New IO.FileStream(NativePath.ToNative(path), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite Or IO.FileShare.Delete)
        End Function

        Public Shared Function Open(path As String, mode As IO.FileMode, access As IO.FileAccess) As IO.FileStream
            Return IO.File.Open(NativePath.ToNative(path), mode, access)
        End Function

        Public Shared Function Open(path As String, mode As IO.FileMode, access As IO.FileAccess, share As IO.FileShare) As IO.FileStream
            Return IO.File.Open(NativePath.ToNative(path), mode, access, share)
        End Function

        Public Shared Function Create(path As String) As IO.FileStream
            Return IO.File.Create(NativePath.ToNative(path))
        End Function

        Public Shared Sub Delete(path As String)
            IO.File.Delete(NativePath.ToNative(path))
        End Sub

        ''' <summary>Deletes a file; with ignoreReadOnly a read-only file goes too.</summary>
        Public Shared Sub Delete(path As String, ignoreReadOnly As Boolean)
            Dim native As String = NativePath.ToNative(path)
            If ignoreReadOnly AndAlso IO.File.Exists(native) Then
                Dim attributes As IO.FileAttributes = IO.File.GetAttributes(native)
                If (attributes And IO.FileAttributes.ReadOnly) <> 0 Then
                    IO.File.SetAttributes(native, attributes And Not IO.FileAttributes.ReadOnly)
                End If
            End If
            IO.File.Delete(native)
        End Sub

        Public Shared Sub SetLastWriteTimeUtc(path As String, lastWriteTimeUtc As DateTime)
            IO.File.SetLastWriteTimeUtc(NativePath.ToNative(path), lastWriteTimeUtc)
        End Sub

        ''' <summary>What a file or folder is: symbolic links are reparse points.</summary>
        Public Shared Function GetFileSystemEntryInfo(path As String) As FileSystemEntryInfo
            Dim native As String = NativePath.ToNative(path)
            If Not IO.File.Exists(native) AndAlso Not IO.Directory.Exists(native) Then
                Throw New IO.FileNotFoundException("Could not find file '" & path & "'.", path)
            End If
            Return New FileSystemEntryInfo(path, IO.File.GetAttributes(native))
        End Function

    End Class

End Namespace
