' Stand-in for the SDK's call part: a call is one side of a call that the phone system stand-in
' connects.
Namespace OPSSDKCommon.Model.[Call]

    ''' <summary>
    ''' This stub's CallState has only these four states, fewer than the SDK's, so code that checks
    ''' for another SDK state will not compile against it.
    ''' </summary>
    Public Enum CallState
        Ringing
        InCall
        Rejected
        Completed
    End Enum

    Public Enum CallError
        NumberNotFound
    End Enum

End Namespace

Namespace Ozeki.VoIP

    Public Class VoIPEventArgs(Of T)
        Inherits EventArgs

        Public Sub New(item As T)
            Me.Item = item
        End Sub

        Public ReadOnly Property Item As T
    End Class

End Namespace

Namespace OPSSDK

    ''' <summary>
    ''' Unlike the SDK, where IsInCall and IsCallEnded are extension methods written as
    ''' state.IsCallEnded(), these are plain module functions, called as IsCallEnded(state).
    ''' </summary>
    Public Module CallStateHelper
        Public Function IsInCall(state As CallState) As Boolean
            Return state = CallState.InCall
        End Function

        Public Function IsCallEnded(state As CallState) As Boolean
            Return state = CallState.Rejected OrElse state = CallState.Completed
        End Function
    End Module

    Public Interface ICall
        ReadOnly Property OtherParty As String
        Sub Start()
        Sub Accept()
        Sub Reject()
        Sub HangUp()
        Sub ConnectAudioSender(sender As AudioHandler)
        Sub ConnectAudioReceiver(receiver As AudioHandler)
        Event CallStateChanged As EventHandler(Of VoIPEventArgs(Of CallState))
        Event CallErrorOccurred As EventHandler(Of VoIPEventArgs(Of CallError))
    End Interface

    Friend Class OpsCall
        Implements ICall

        Private ReadOnly extension As OpsExtension
        Private ReadOnly id As String

        Friend Sub New(extension As OpsExtension, id As String, otherParty As String)
            Me.extension = extension
            Me.id = id
            Me.OtherParty = otherParty
            extension.Calls(id) = Me
        End Sub

        Public ReadOnly Property OtherParty As String Implements ICall.OtherParty

        Public Event CallStateChanged As EventHandler(Of VoIPEventArgs(Of CallState)) Implements ICall.CallStateChanged
        Public Event CallErrorOccurred As EventHandler(Of VoIPEventArgs(Of CallError)) Implements ICall.CallErrorOccurred

        Public Sub Start() Implements ICall.Start
            Send("CALL", OtherParty)
        End Sub

        Public Sub Accept() Implements ICall.Accept
            Send("ACCEPT")
        End Sub

        Public Sub Reject() Implements ICall.Reject
            Send("REJECT")
        End Sub

        Public Sub HangUp() Implements ICall.HangUp
            Send("HANGUP")
        End Sub

        Public Sub Connect(handler As AudioHandler) Implements ICall.ConnectAudioSender, ICall.ConnectAudioReceiver
            handler.Calls.Add(Me)
        End Sub

        Friend Sub SendAudio(audio As Byte())
            Send("AUDIO", Convert.ToBase64String(audio))
        End Sub

        Private Sub Send(word As String, ParamArray fields As String())
            extension.Client.Send(String.Join(" ", {word, id}.Concat(fields)))
        End Sub

        ' Audio that comes in is dropped, as the speaker stand-in would drop it.
        Friend Sub Handle(parts As String())
            Select Case parts(0)
                Case "STATE"
                    Dim state = [Enum].Parse(Of CallState)(parts(2))
                    If CallStateHelper.IsCallEnded(state) Then
                        extension.Calls.TryRemove(id, Nothing)
                    End If
                    RaiseEvent CallStateChanged(Me, New VoIPEventArgs(Of CallState)(state))
                Case "CALLERROR"
                    extension.Calls.TryRemove(id, Nothing)
                    RaiseEvent CallErrorOccurred(Me, New VoIPEventArgs(Of CallError)([Enum].Parse(Of CallError)(parts(2))))
            End Select
        End Sub
    End Class

End Namespace
