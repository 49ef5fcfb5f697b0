Imports System.Runtime.InteropServices

''' <summary>
''' Connects a UNC path with a user, password and domain through WNetAddConnection2. errorcode is
''' its Windows error code, 0 when connected; where mpr.dll cannot be loaded (not Windows) it is
''' 1222, ERROR_NO_NETWORK. The connection is left in place.
''' </summary>
Public Class UNCAuth
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure NETRESOURCE
        Public dwScope As Integer
        Public dwType As Integer
        Public dwDisplayType As Integer
        Public dwUsage As Integer
        Public lpLocalName As String
        Public lpRemoteName As String
        Public lpComment As String
        Public lpProvider As String
    End Structure

    <DllImport("mpr.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function WNetAddConnection2(ByRef resource As NETRESOURCE, ByVal password As String, ByVal username As String, ByVal flags As Integer) As Integer
    End Function

    Public Sub New(ByVal path As String, ByVal user As String, ByVal pass As String, ByVal domain As String, ByRef errorcode As Integer)
        Dim resource As New NETRESOURCE
        resource.dwType = 1 'RESOURCETYPE_DISK
        resource.lpRemoteName = path
        If String.IsNullOrEmpty(user) Then
            user = Nothing
        ElseIf Not String.IsNullOrEmpty(domain) Then
            user = domain & "\" & user
        End If
        Try
            errorcode = WNetAddConnection2(resource, pass, user, 0)
        Catch ex As Exception
            errorcode = 1222
        End Try
    End Sub
End Class
