' Stand-in for the SDK's message model.
Namespace OPSSDKCommon.Model.Message

    Public Class Message
        Public Property MessageId As String
        Public Property Sender As String
        Public Property Recipient As String
        Public Property Content As String
    End Class

    Public Class SMSMessage
        Inherits Message

        Public Sub New(recipient As String, content As String)
            Me.MessageId = Guid.NewGuid().ToString("N")
            Me.Recipient = recipient
            Me.Content = content
        End Sub
    End Class

    ''' <summary>The phone system's answer to a message sent: whether a holder of the recipient number got it.</summary>
    Public Enum MessageRoutingState
        Routed
        NotRouted
    End Enum

    Public Class SendMessageResult
        Friend Sub New(routingState As MessageRoutingState)
            Me.RoutingState = routingState
        End Sub

        Public ReadOnly Property RoutingState As MessageRoutingState
    End Class

    Public Enum MessageResult
        Success
        Failed
    End Enum

    ''' <summary>A submit or delivery report; CallbackId is the MessageId of the message that it reports on.</summary>
    Public Class MessageResultEventArgs
        Inherits EventArgs

        Friend Sub New(callbackId As String, result As MessageResult)
            Me.CallbackId = callbackId
            Me.Result = result
        End Sub

        Public ReadOnly Property CallbackId As String
        Public ReadOnly Property Result As MessageResult
    End Class

End Namespace
