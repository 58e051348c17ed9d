' Stand-ins for the sound devices, which this machine lacks (the speaker drops the audio that it
' gets and the microphone sends none), and a speech synthesizer that hands on to espeak-ng.
Namespace Ozeki.Media.MediaHandlers

    Public MustInherit Class AudioHandler
        ''' <summary>The calls that this handler is connected to.</summary>
        Friend ReadOnly Calls As New List(Of OpsCall)
        Private started As Boolean

        Public Sub Start()
            started = True
        End Sub
    End Class

    Public Class Speaker
        Inherits AudioHandler

        Public Shared Function GetDefaultDevice() As Speaker
            Return New Speaker()
        End Function
    End Class

    Public Class Microphone
        Inherits AudioHandler

        Public Shared Function GetDefaultDevice() As Microphone
            Return New Microphone()
        End Function
    End Class

    Public Class TextToSpeech
        Inherits AudioHandler

        Public Event Stopped As EventHandler

        ''' <summary>Speaks the text with espeak-ng, sends the WAV audio on each call connected, then stops.</summary>
        Public Sub AddAndStartText(text As String)
            Start()
            Dim audio As New MemoryStream()
            Dim info As New ProcessStartInfo("espeak-ng", "--stdout") With {.RedirectStandardInput = True, .RedirectStandardOutput = True}
            Using espeak = Process.Start(info)
                espeak.StandardInput.Write(text)
                espeak.StandardInput.Close()
                espeak.StandardOutput.BaseStream.CopyTo(audio)
                espeak.WaitForExit()
            End Using
            Dim wav = audio.ToArray()
            For Each phoneCall In Calls
                phoneCall.SendAudio(wav)
            Next
            RaiseEvent Stopped(Me, EventArgs.Empty)
        End Sub
    End Class

End Namespace
