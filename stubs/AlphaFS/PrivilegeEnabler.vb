' Stand-in for the AlphaFS library's Alphaleonis.Win32.Security.Privilege and PrivilegeEnabler,
' written for this project: under Mono, AlphaFS's calls go to kernel32 (advapi32 here) and fail.
' Windows privileges have no meaning on Linux, so enabling them does nothing.
Namespace Alphaleonis.Win32.Security

    ''' <summary>The Windows privileges the callers ask for.</summary>
    Public Enum Privilege
        Backup
        Restore
        Security
        TakeOwnership
        CreateToken
    End Enum

    ''' <summary>Would enable privileges for the life of the object; does nothing here.</summary>
    Public NotInheritable Class PrivilegeEnabler
        Implements IDisposable

        Public Sub New(privilege As Privilege, ParamArray privileges As Privilege())
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
