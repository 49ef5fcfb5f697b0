''' <summary>
''' Declares a contract whose implementers turn two string arguments into a string result.
''' </summary>
Public Interface ISharedInterface
    Function HelloWorld(type As String, input As String) As String
End Interface
