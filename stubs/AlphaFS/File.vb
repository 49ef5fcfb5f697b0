' Stand-in for the AlphaFS library's Alphaleonis.Win32.Filesystem.File, written for this project:
' under Mono, AlphaFS's calls go to kernel32 and fail. Each member maps the Windows path it is
' given (see NativePath.vb) and does the work through System.IO.
Imports IO = System.IO
Imports System.Runtime.InteropServices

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

        ''' <summary>
        ''' Sets the time to the 100 ns tick, as NTFS keeps it: the callers compare ToBinary of the
        ''' times read back (skip by date), and System.IO under Mono sets them to the microsecond
        ''' only. Through utimensat where libc has it, else through System.IO.
        ''' </summary>
        Public Shared Sub SetLastWriteTimeUtc(path As String, lastWriteTimeUtc As DateTime)
            Dim native As String = NativePath.ToNative(path)
            Dim utc As DateTime = If(lastWriteTimeUtc.Kind = DateTimeKind.Local, lastWriteTimeUtc.ToUniversalTime(), lastWriteTimeUtc)
            Dim ticks As Long = utc.Ticks - UnixEpochTicks
            Dim seconds As Long = ticks \ TimeSpan.TicksPerSecond
            Dim rest As Long = ticks Mod TimeSpan.TicksPerSecond
            If rest < 0 Then
                rest += TimeSpan.TicksPerSecond
                seconds -= 1
            End If
            Dim times() As Timespec = {New Timespec With {.Nanoseconds = UtimeOmit}, New Timespec With {.Seconds = seconds, .Nanoseconds = rest * 100}}
            Try
                If utimensat(AtFdCwd, native, times, 0) = 0 Then Return
            Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            End Try
            IO.File.SetLastWriteTimeUtc(native, lastWriteTimeUtc)
        End Sub

        Private Const UnixEpochTicks As Long = 621355968000000000L
        Private Const AtFdCwd As Integer = -100
        Private Const UtimeOmit As Long = (1L << 30) - 2

        <StructLayout(LayoutKind.Sequential)>
        Private Structure Timespec
            Public Seconds As Long
            Public Nanoseconds As Long
        End Structure

        <DllImport("libc", SetLastError:=True)>
        Private Shared Function utimensat(dirfd As Integer, pathname As String, times() As Timespec, flags As Integer) As Integer
        End Function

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
