' Stand-in for the XDMessaging library (TheCodeKing.Net.Messaging), written for this project.
Namespace TheCodeKing.Net.Messaging

    ''' <summary>Makes broadcasters. Every mode gives the same folder transport (see ChannelStore).</summary>
    Public NotInheritable Class XDBroadcast

        Private Sub New()
        End Sub

        Public Shared Function CreateBroadcast(ByVal mode As XDTransportMode) As IXDBroadcast
            Return New FolderBroadcast()
        End Function

        Private Class FolderBroadcast
            Implements IXDBroadcast

            ''' <summary>Delivers the message to every listener registered on the channel, in any process of this machine.</summary>
            Public Sub SendToChannel(ByVal channel As String, ByVal message As String) Implements IXDBroadcast.SendToChannel
                ChannelStore.Send(channel, message)
            End Sub
        End Class

    End Class

End Namespace
