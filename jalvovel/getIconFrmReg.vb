Imports Microsoft.Win32

''' <summary>
''' The icon of a file type from the registry's shell associations (HKEY_CLASSES_ROOT, the type's
''' DefaultIcon); a blank 16x16 image where none is found, as on Linux.
''' </summary>
Public Class getIconFrmReg
    Public Function getIcon(ByVal extension As String) As Image
        Try
            Dim progid As String = extension
            Using typekey As RegistryKey = Registry.ClassesRoot.OpenSubKey(extension)
                If typekey IsNot Nothing AndAlso typekey.GetValue("") IsNot Nothing Then progid = typekey.GetValue("").ToString
            End Using
            Using iconkey As RegistryKey = Registry.ClassesRoot.OpenSubKey(progid & "\DefaultIcon")
                If iconkey IsNot Nothing Then
                    ' "path,index": the index is dropped, the file's own icon is taken
                    Dim iconpath As String = Environment.ExpandEnvironmentVariables(iconkey.GetValue("").ToString.Split(","c)(0).Trim(""""c))
                    If iconpath.ToLower.EndsWith(".ico") Then Return New Icon(iconpath, 16, 16).ToBitmap
                    Return Icon.ExtractAssociatedIcon(iconpath).ToBitmap
                End If
            End Using
        Catch ex As Exception
        End Try
        Return New Bitmap(16, 16)
    End Function
End Class
