' Stand-in for the SDK's API extension: a phone number whose calls and messages this client gets.
Namespace OPSSDK

    Public Interface IAPIExtension
        ReadOnly Property ExtensionId As String
        Function SendMessage(message As Message) As SendMessageResult
        Function CreateCall(target As String) As ICall
        Event IncomingCall As EventHandler(Of VoIPEventArgs(Of ICall))
        Event MessageReceived As EventHandler(Of Message)
        Event MessageSubmitted As EventHandler(Of MessageResultEventArgs)
        Event MessageDelivered As EventHandler(Of MessageResultEventArgs)
    End Interface

    Friend Class OpsExtension
        Implements IAPIExtension

        Friend ReadOnly Client As OpsClient
        Friend ReadOnly Calls As New ConcurrentDictionary(Of String, OpsCall)

        Friend Sub New(client As OpsClient, extensionId As String)
            Me.Client = client
            Me.ExtensionId = extensionId
        End Sub

        Public ReadOnly Property ExtensionId As String Implements IAPIExtension.ExtensionId

        Public Event IncomingCall As EventHandler(Of VoIPEventArgs(Of ICall)) Implements IAPIExtension.IncomingCall
        Public Event MessageReceived As EventHandler(Of Message) Implements IAPIExtension.MessageReceived
        Public Event MessageSubmitted As EventHandler(Of MessageResultEventArgs) Implements IAPIExtension.MessageSubmitted
        Public Event MessageDelivered As EventHandler(Of MessageResultEventArgs) Implements IAPIExtension.MessageDelivered

        Public Function SendMessage(message As Message) As SendMessageResult Implements IAPIExtension.SendMessage
            Dim answer = Client.Request(String.Join(" ", "MSG", message.MessageId, message.Recipient, message.Content))
            Return New SendMessageResult([Enum].Parse(Of MessageRoutingState)(answer))
        End Function

        Public Function CreateCall(target As String) As ICall Implements IAPIExtension.CreateCall
            Return New OpsCall(Me, Guid.NewGuid().ToString("N"), target)
        End Function

        ' Raises the event that a line from the phone system stands for.
        Friend Sub Handle(parts As String())
            Dim phoneCall As OpsCall = Nothing
            Select Case parts(0)
                Case "RECV"
                    RaiseEvent MessageReceived(Me, New Message With {.MessageId = parts(1), .Sender = parts(2), .Content = parts(3)})
                Case "SUBMIT"
                    RaiseEvent MessageSubmitted(Me, New MessageResultEventArgs(parts(1), [Enum].Parse(Of MessageResult)(parts(2))))
                Case "DELIVER"
                    RaiseEvent MessageDelivered(Me, New MessageResultEventArgs(parts(1), [Enum].Parse(Of MessageResult)(parts(2))))
                Case "RING"
                    RaiseEvent IncomingCall(Me, New VoIPEventArgs(Of ICall)(New OpsCall(Me, parts(1), parts(2))))
                Case Else
                    If Calls.TryGetValue(parts(1), phoneCall) Then
                        phoneCall.Handle(parts)
                    End If
            End Select
        End Sub
    End Class

End Namespace
