' Each test drives the built program as a user would, against the phone system stand-in.
Public Class ProgramTests
    Implements IClassFixture(Of PhoneSystemFixture)

    Private ReadOnly server As ConsoleRun

    Public Sub New(fixture As PhoneSystemFixture)
        server = fixture.Server
    End Sub

    <Fact>
    Public Sub LogsInAfterFailuresAndTakesAnExtension()
        Using program As New ConsoleRun("OPSSimpleExamplesVisualBasic")
            program.Type("127.0.0.2", "", "secret", "", "", "wrong", "", "", "secret", "", "555", "100")
            program.WaitFor("Could not connect to the phone system at 127.0.0.2")
            program.WaitFor("Connection fail try again.")
            program.WaitFor("Server address (default: 127.0.0.1): ")
            program.WaitFor("Connection fail try again.")
            program.WaitFor("Successfully connected to 127.0.0.1 with username: admin.")
            program.WaitFor("API Extension phone number cannot be empty.")
            program.WaitFor("Invalid API Extension phone number.")
            program.WaitFor("[100@127.0.0.1]> ")
        End Using
    End Sub

    <Fact>
    Public Sub ReadsCommandsUntilExit()
        Using program = ConsoleRun.LoggedIn("100")
            ' "Help" in mixed case is still expected to list the commands.
            program.Type("", "   ", """""", "frobnicate", "Help", "exit")
            ' An empty line, spaces alone and an empty quote pair print nothing but the prompt again.
            program.WaitFor("\G(" & Regex.Escape("[100@127.0.0.1]> ") & "){3}Invalid command\.", isRegex:=True)
            program.WaitFor("Available commands:")
            ' ExitCode fails the test if the program has not ended within 15 seconds of "exit".
            Assert.Equal(0, program.ExitCode())
        End Using
    End Sub

    <Fact>
    Public Sub SplitsCommandsOnSpacesOutsideQuotes()
        Using sender = ConsoleRun.LoggedIn("100"), recipient = ConsoleRun.LoggedIn("101")
            ' Runs of spaces between arguments count as one, and the quotes join ab with "c  d"
            ' into the content "abc  d" with both inner spaces kept. An unclosed quote runs to the
            ' end of the line. A quoted "101 x" is a single argument, which leaves sendsms too few
            ' parameters.
            sender.Type("sendsms   101   ab""c  d""", "sendsms 101 ""left  open", "sendsms ""101 x""")
            ' The closing vbLf requires the content to end exactly there, with no stray quote or
            ' trailing space.
            recipient.WaitFor("Message received from: 100, content: abc  d" & vbLf)
            recipient.WaitFor("Message received from: 100, content: left  open" & vbLf)
            sender.WaitFor("Invalid sendsms parameters.")
        End Using
    End Sub

    <Fact>
    Public Sub SendsMessagesAndPrintsTheirReports()
        Using sender = ConsoleRun.LoggedIn("100"), recipient = ConsoleRun.LoggedIn("101")
            sender.Type("sendsms 555 hi")
            Dim lost = sender.WaitFor("Message id: (\w+), result: NotRouted", isRegex:=True).Groups(1).Value
            sender.WaitFor("Message submit report received. Message id: " & lost & ", result: Failed")
            sender.Type("sendsms 101 ""hello  world""")
            Dim sent = sender.WaitFor("Message id: (\w+), result: Routed", isRegex:=True).Groups(1).Value
            sender.WaitFor("Message submit report received. Message id: " & sent & ", result: Success")
            ' A routed message gets SUBMIT Success and then DELIVER Success.
            sender.WaitFor("Message delivery report received. Message id: " & sent & ", result: Success")
            recipient.WaitFor("Message received from: 100, content: hello  world")
            server.WaitFor("from 100 to 101 routed: hello  world")
            ' Printed is all the output so far, so no delivery report for the lost id may have
            ' appeared anywhere in it.
            Assert.DoesNotContain("delivery report received. Message id: " & lost, sender.Printed)
        End Using
    End Sub

    <Fact>
    Public Sub CallsAnswersAndHangsUp()
        Using caller = ConsoleRun.LoggedIn("100"), callee = ConsoleRun.LoggedIn("101")
            caller.Type("call 101")
            caller.WaitFor("Call state changed: Ringing")
            callee.WaitFor("Incoming call received from: 100")
            ' Nothing is typed at the callee, so the program is expected to accept an incoming
            ' call by itself.
            callee.WaitFor("Call state changed: InCall")
            caller.WaitFor("Call state changed: InCall")
            caller.Type("call 101")
            caller.WaitFor("Call already in progress. Please hangup the current call.")
            caller.Type("hangup")
            caller.WaitFor("Call state changed: Completed")
            callee.WaitFor("Call state changed: Completed")

            caller.Type("call 101")
            callee.WaitFor("Call state changed: InCall")
            callee.Type("exit")
            caller.WaitFor("Call state changed: Completed")
        End Using
    End Sub

    <Fact>
    Public Sub RejectsACallWhileInAnother()
        Using caller = ConsoleRun.LoggedIn("100"), callee = ConsoleRun.LoggedIn("101"), third = ConsoleRun.LoggedIn("102")
            caller.Type("call 101")
            callee.WaitFor("Call state changed: InCall")
            third.Type("call 101")
            callee.WaitFor("Another call in progress. Incoming call rejected automatically.")
            third.WaitFor("Call state changed: Rejected")
            third.Type("call 101")
            third.WaitFor("Call state changed: Ringing")
        End Using
    End Sub

    <Fact>
    Public Sub PrintsACallErrorForAnUnheldNumber()
        Using caller = ConsoleRun.LoggedIn("100")
            caller.Type("call", "call 555")
            caller.WaitFor("Invalid call parameters.")
            caller.WaitFor("Call error occurred: NumberNotFound")
            ' The same error on a retry, rather than "Call already in progress", shows that the
            ' failed call left no call open.
            caller.Type("call 555")
            caller.WaitFor("Call error occurred: NumberNotFound")
        End Using
    End Sub

    <Fact>
    Public Sub SpeaksTheMessageIntoTheCall()
        Using caller = ConsoleRun.LoggedIn("100"), callee = ConsoleRun.LoggedIn("101")
            Dim bytes As New List(Of Integer)
            For Each message In {"Hello from the example", "Hello from the example, with a good deal more to say"}
                caller.Type("callandsay 101 """ & message & """")
                callee.WaitFor("Incoming call received from: 100")
                bytes.Add(CInt(server.WaitFor("from 100 to 101: (\d+) bytes", isRegex:=True).Groups(1).Value))
                callee.WaitFor("Call state changed: Completed")
                ' Both sides reaching Completed shows that the call ends after the speech.
                caller.WaitFor("Call state changed: Completed")
            Next
            ' The longer text gives more audio bytes, for example more than the 22 characters of
            ' the first message would.
            Assert.True(bytes(1) > bytes(0), "A longer message gives more audio.")
            caller.Type("callandsay 101")
            ' callandsay without a message is refused.
            caller.WaitFor("Invalid callandsay parameters.")
        End Using
    End Sub
End Class
