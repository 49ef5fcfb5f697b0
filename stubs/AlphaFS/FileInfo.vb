' Stand-in for the AlphaFS library's Alphaleonis.Win32.Filesystem.FileInfo, written for this
' project: under Mono, AlphaFS's calls go to kernel32 and fail. Wraps a System.IO.FileInfo of the
' mapped path (see NativePath.vb).
Imports IO = System.IO

Namespace Alphaleonis.Win32.Filesystem

    Public NotInheritable Class FileInfo

        Private ReadOnly _info As IO.FileInfo

        Public Sub New(fileName As String)
            _info = New IO.FileInfo(NativePath.ToNative(fileName))
        End Sub

        ''' <summary>The time of the last write, in UTC (1601-01-01 for a missing file, as System.IO answers).</summary>
        Public ReadOnly Property LastWriteTimeUtc As DateTime
            Get
                Return _info.LastWriteTimeUtc
            End Get
        End Property

        ''' <summary>The size in bytes; FileNotFoundException for a missing file.</summary>
        Public ReadOnly Property Length As Long
            Get
                Return _info.Length
            End Get
        End Property

    End Class

End Namespace
