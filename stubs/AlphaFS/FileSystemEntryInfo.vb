' Stand-in for the AlphaFS library's Alphaleonis.Win32.Filesystem.FileSystemEntryInfo, written for
' this project: under Mono, AlphaFS's calls go to kernel32 and fail. Filled by
' File.GetFileSystemEntryInfo from System.IO's attributes (Mono marks a symbolic link as a
' reparse point, and on Linux symbolic links are the only reparse points).
Imports IO = System.IO

Namespace Alphaleonis.Win32.Filesystem

    Public NotInheritable Class FileSystemEntryInfo

        Private ReadOnly _fullPath As String
        Private ReadOnly _attributes As IO.FileAttributes

        Friend Sub New(fullPath As String, attributes As IO.FileAttributes)
            _fullPath = fullPath
            _attributes = attributes
        End Sub

        Public ReadOnly Property IsReparsePoint As Boolean
            Get
                Return (_attributes And IO.FileAttributes.ReparsePoint) <> 0
            End Get
        End Property

        Public ReadOnly Property IsSymbolicLink As Boolean
            Get
                Return IsReparsePoint
            End Get
        End Property

    End Class

End Namespace
