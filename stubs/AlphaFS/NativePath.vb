' Stand-in for part of the AlphaFS library (Alphaleonis.Win32.Filesystem), written for this
' project: under Mono, AlphaFS's calls go to kernel32 and fail. This file turns the Windows paths
' the callers give into paths System.IO understands on Linux, and keeps the shadow devices that the
' Alphaleonis.Win32.Vss stand-in (AlphaVSS project) makes.
'
' Rules:
'   \\?\ and \\.\ prefixes are dropped; \\?\UNC\server\share is \\server\share.
'   A drive letter maps to "/" (the only volume here): C:\tmp\src is /tmp/src.
'   A path rooted at "\" is rooted at "/": \tmp\dst\x is /tmp/dst/x.
'   Backslashes become "/", and runs of separators one "/"; so \\server\share\x (UNC) is
'   /server/share/x, where MONO_IOMAP puts it too.
'   \\?\GLOBALROOT\Device\HarddiskVolumeShadowCopyN\rest is the volume that shadow copy was made
'   of, followed by rest; a device that no shadow copy owns (never made, or deleted) is not found.
'   Relative paths stay relative.
Imports System.Runtime.CompilerServices

<Assembly: InternalsVisibleTo("AlphaVSS")>

Namespace Alphaleonis.Win32.Filesystem

    Friend NotInheritable Class NativePath

        Private Const DevicePrefix As String = "GLOBALROOT\Device\"
        Private Const ShadowName As String = "HarddiskVolumeShadowCopy"

        ' "HarddiskVolumeShadowCopyN" -> the volume it was made of, as the Vss caller gave it ("C:\").
        Private Shared ReadOnly ShadowVolumes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly Padlock As New Object

        Private Sub New()
        End Sub

        ''' <summary>Makes a shadow device (\\?\GLOBALROOT\Device\HarddiskVolumeShadowCopyN) stand for a volume.</summary>
        Friend Shared Sub RegisterShadow(deviceObject As String, volume As String)
            Dim key As String = ShadowKey(deviceObject)
            If key Is Nothing Then Throw New ArgumentException("Not a shadow copy device: " & deviceObject, "deviceObject")
            SyncLock Padlock
                ShadowVolumes(key) = volume
            End SyncLock
        End Sub

        Friend Shared Sub UnregisterShadow(deviceObject As String)
            Dim key As String = ShadowKey(deviceObject)
            If key Is Nothing Then Return
            SyncLock Padlock
                ShadowVolumes.Remove(key)
            End SyncLock
        End Sub

        ''' <summary>The Linux path for a Windows path.</summary>
        Friend Shared Function ToNative(path As String) As String
            If path Is Nothing Then Throw New ArgumentNullException("path")
            If path.Trim().Length = 0 Then Throw New ArgumentException("The path is empty.", "path")

            Dim p As String = path
            If StartsWithI(p, "\\?\UNC\") Then
                p = "\\" & p.Substring(8)
            ElseIf StartsWithI(p, "\\?\") OrElse StartsWithI(p, "\\.\") Then
                p = p.Substring(4)
                If StartsWithI(p, DevicePrefix) Then Return ShadowToNative(p, path)
            End If

            If p.Length >= 2 AndAlso p(1) = ":"c AndAlso IsDriveLetter(p(0)) Then
                p = "\" & p.Substring(2)
            End If

            p = p.Replace("\"c, "/"c)
            While p.Contains("//")
                p = p.Replace("//", "/")
            End While
            Return p
        End Function

        ''' <summary>An entry of a folder in the caller's form: the folder as given, a separator, the name.</summary>
        Friend Shared Function Join(callerDir As String, name As String) As String
            If callerDir.EndsWith("\") OrElse callerDir.EndsWith("/") Then Return callerDir & name
            If callerDir.Contains("/") AndAlso Not callerDir.Contains("\") Then Return callerDir & "/" & name
            Return callerDir & "\" & name
        End Function

        ' p is the path without its \\?\ prefix, starting with GLOBALROOT\Device\.
        Private Shared Function ShadowToNative(p As String, original As String) As String
            Dim rest As String = p.Substring(DevicePrefix.Length)
            Dim cut As Integer = rest.IndexOfAny(New Char() {"\"c, "/"c})
            Dim device As String = If(cut < 0, rest, rest.Remove(cut))
            Dim tail As String = If(cut < 0, "", rest.Substring(cut))

            Dim volume As String = Nothing
            If IsShadowName(device) Then
                SyncLock Padlock
                    ShadowVolumes.TryGetValue(device, volume)
                End SyncLock
            End If
            If volume Is Nothing Then
                Throw New Global.System.IO.DirectoryNotFoundException("Could not find a part of the path '" & original & "' (no such device).")
            End If

            Return ToNative(volume.TrimEnd("\"c, "/"c) & "\" & tail.TrimStart("\"c, "/"c))
        End Function

        ' "HarddiskVolumeShadowCopyN" for any form of the device name, else Nothing.
        Private Shared Function ShadowKey(deviceObject As String) As String
            If deviceObject Is Nothing Then Return Nothing
            Dim p As String = deviceObject.TrimEnd("\"c)
            If StartsWithI(p, "\\?\") OrElse StartsWithI(p, "\\.\") Then p = p.Substring(4)
            If Not StartsWithI(p, DevicePrefix) Then Return Nothing
            p = p.Substring(DevicePrefix.Length)
            If Not IsShadowName(p) Then Return Nothing
            Return p
        End Function

        Private Shared Function IsShadowName(device As String) As Boolean
            If Not StartsWithI(device, ShadowName) OrElse device.Length = ShadowName.Length Then Return False
            For i As Integer = ShadowName.Length To device.Length - 1
                If Not Char.IsDigit(device(i)) Then Return False
            Next
            Return True
        End Function

        Private Shared Function IsDriveLetter(c As Char) As Boolean
            Return (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "a"c AndAlso c <= "z"c)
        End Function

        Private Shared Function StartsWithI(s As String, prefix As String) As Boolean
            Return s.StartsWith(prefix, StringComparison.OrdinalIgnoreCase)
        End Function

    End Class

End Namespace
