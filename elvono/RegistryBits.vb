Imports Microsoft.Win32

''' <summary>
''' Every setting lives under one key of HKEY_LOCAL_MACHINE. Paths are relative to it and may end
''' with a backslash. A missing value or key reads as "FALSE". Calls are taken one at a time, as
''' Mono's registry gives wrong answers to reads from several threads at once.
''' </summary>
Public Class RegistryBits
    Public Const RootPath As String = "SOFTWARE\Jalvovel"
    Private Shared ReadOnly RegistryLock As New Object

    Private Shared Function FullPath(ByVal path As String) As String
        path = path.Trim("\"c)
        If path = "" Then Return RootPath
        Return RootPath & "\" & path
    End Function

    Public Shared Function Reg_ReadValue(ByVal path As String, ByVal name As String) As String
        SyncLock RegistryLock
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(FullPath(path))
                If key Is Nothing Then Return "FALSE"
                Dim value As Object = key.GetValue(name)
                If value Is Nothing Then Return "FALSE"
                Return value.ToString
            End Using
        End SyncLock
    End Function

    ''' <summary>Reads a full HKLM path; a missing value or key gives 0.</summary>
    Public Shared Function Reg_ReadValueUniversal(ByVal path As String, ByVal name As String) As Object
        SyncLock RegistryLock
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(path)
                If key Is Nothing Then Return 0
                Return key.GetValue(name, 0)
            End Using
        End SyncLock
    End Function

    Public Shared Sub Reg_WriteValue(ByVal path As String, ByVal name As String, ByVal value As Object)
        SyncLock RegistryLock
            Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(FullPath(path))
                key.SetValue(name, value.ToString, RegistryValueKind.String)
            End Using
        End SyncLock
    End Sub

    Public Shared Sub Reg_CreateKey(ByVal path As String)
        SyncLock RegistryLock
            Registry.LocalMachine.CreateSubKey(FullPath(path)).Close()
        End SyncLock
    End Sub

    Public Shared Function Reg_CheckSubkey(ByVal path As String) As Boolean
        SyncLock RegistryLock
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(FullPath(path))
                Return key IsNot Nothing
            End Using
        End SyncLock
    End Function

    ''' <summary>The open key, or Nothing when it is missing.</summary>
    Public Shared Function Reg_GetSubkey(ByVal path As String) As RegistryKey
        SyncLock RegistryLock
            Return Registry.LocalMachine.OpenSubKey(FullPath(path))
        End SyncLock
    End Function

    Public Shared Sub Reg_DelValue(ByVal path As String, ByVal name As String)
        SyncLock RegistryLock
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(FullPath(path), True)
                If key IsNot Nothing Then key.DeleteValue(name, False)
            End Using
        End SyncLock
    End Sub

    Public Shared Sub Reg_DelSubkey(ByVal path As String)
        SyncLock RegistryLock
            Registry.LocalMachine.DeleteSubKeyTree(FullPath(path), False)
        End SyncLock
    End Sub

    ''' <summary>Moves the sub key oldname of parent, with all below it, to newname.</summary>
    Public Shared Sub Reg_RenameSubKey(ByVal parent As String, ByVal oldname As String, ByVal newname As String)
        SyncLock RegistryLock
            Using source As RegistryKey = Registry.LocalMachine.OpenSubKey(FullPath(parent & "\" & oldname))
                If source Is Nothing Then Exit Sub
                Using target As RegistryKey = Registry.LocalMachine.CreateSubKey(FullPath(parent & "\" & newname))
                    CopyKey(source, target)
                End Using
            End Using
            Reg_DelSubkey(parent & "\" & oldname)
        End SyncLock
    End Sub

    Private Shared Sub CopyKey(ByVal source As RegistryKey, ByVal target As RegistryKey)
        For Each name As String In source.GetValueNames
            target.SetValue(name, source.GetValue(name), source.GetValueKind(name))
        Next
        For Each subname As String In source.GetSubKeyNames
            Using s As RegistryKey = source.OpenSubKey(subname), t As RegistryKey = target.CreateSubKey(subname)
                CopyKey(s, t)
            End Using
        Next
    End Sub
End Class
