''' <summary>A listed file: its full name, its index on the list, and its name below the source folder.</summary>
Public Class FileDetails
    Public MyFilename As String
    Public MyIndex As Integer
    Public MyFilenameNoPath As String

    Public Sub New(ByVal device As String, ByVal filename As String, ByVal index As Integer, ByVal filenameNoPath As String)
        MyFilename = filename
        MyIndex = index
        MyFilenameNoPath = filenameNoPath
    End Sub
End Class
