' Stand-in for the XDMessaging library (TheCodeKing.Net.Messaging), written for this project.
' Only the members Jalvovel calls are here.
Namespace TheCodeKing.Net.Messaging

    ''' <summary>
    ''' Transport names the callers pass. In this stand-in every mode uses the same
    ''' folder transport, so a WindowsMessaging sender reaches a Compatibility listener.
    ''' </summary>
    Public Enum XDTransportMode
        WindowsMessaging
        IOStream
        Compatibility
    End Enum

    ''' <summary>A message and the channel it came on.</summary>
    Public Class DataGram
        Private ReadOnly _channel As String
        Private ReadOnly _message As String

        Public Sub New(ByVal channel As String, ByVal message As String)
            _channel = channel
            _message = message
        End Sub

        Public ReadOnly Property Channel As String
            Get
                Return _channel
            End Get
        End Property

        Public ReadOnly Property Message As String
            Get
                Return _message
            End Get
        End Property
    End Class

    Public Class XDMessageEventArgs
        Inherits EventArgs

        Private ReadOnly _dataGram As DataGram

        Public Sub New(ByVal dataGram As DataGram)
            _dataGram = dataGram
        End Sub

        Public ReadOnly Property DataGram As DataGram
            Get
                Return _dataGram
            End Get
        End Property
    End Class

    Public Delegate Sub XDMessageHandler(ByVal sender As Object, ByVal e As XDMessageEventArgs)

    Public Interface IXDBroadcast
        Sub SendToChannel(ByVal channel As String, ByVal message As String)
    End Interface

    Public Interface IXDListener
        Inherits IDisposable
        Sub RegisterChannel(ByVal channel As String)
        Sub UnRegisterChannel(ByVal channel As String)
        Event MessageReceived As XDMessageHandler
    End Interface

End Namespace
