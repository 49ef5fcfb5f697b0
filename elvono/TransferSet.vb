''' <summary>
''' Changed data of list MyID for the send stream: records of offset (8), length (4) and bytes in
''' SendStream up to its Position. MyID -1 asks the store to commit the list.
''' </summary>
Public Class TransferSet
    Public MyID As Integer
    Public SendStream As IO.MemoryStream
End Class
