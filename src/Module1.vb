' Runs a console client that logs in to a phone system server through OpsClient, binds to one API
' extension, and then loops reading text commands to send SMS messages, place calls, or place
' calls that speak a message. Main runs three steps in order: greeting, login (which repeats until
' it succeeds and also picks the extension), then the endless command loop. The module fields
' client, apiExtension and phoneCall are shared between the command loop and the SDK event
' handlers. phoneCall holds at most one tracked call: each path that starts a call checks it
' first, while hangup, call end and call error set it back to Nothing.
Imports OPSSDK
Imports OPSSDKCommon.Model.Message
Imports Ozeki.Media.MediaHandlers

Module Module1

    ''' <summary>
    ''' Created anew on each login attempt, and used by GetAPIExtension to look up extensions.
    ''' </summary>
    Public client As OpsClient
    ''' <summary>
    ''' The single tracked call, or Nothing when idle; OutCall, CallAndSay and incoming calls refuse
    ''' to start another while it is set.
    ''' </summary>
    Public phoneCall As ICall
    Public apiExtension As IAPIExtension
    ''' <summary>
    ''' Empty until login succeeds, so the login questions appear without a prefix; afterwards it
    ''' reads like [extension@server]&gt; and starts every input line.
    ''' </summary>
    Public prompt As String = String.Empty

    ''' <summary>
    ''' ReadLoginInfos returns only after a login has succeeded, so ReadCommands runs with client,
    ''' apiExtension and prompt already set.
    ''' </summary>
    Sub Main()
        ShowGreetingMessage()
        ReadLoginInfos()
        ReadCommands()
    End Sub

#Region "Init"

    Sub ShowGreetingMessage()
        Console.WriteLine("This is a simple Ozeki Phone System XE demo written in Visual Basic.")
        Console.WriteLine("It can be used to setup calls, send sms's and receive")
        Console.WriteLine("corresponding delivery reports.")
        Console.WriteLine("The source code of this demo can be downloaded from: ")
        Console.WriteLine("http://www.phone-examples.example/voip-developers.html")
        Console.WriteLine("-------------------------------------------------------------------------------")
        Console.WriteLine()
    End Sub

    Sub ReadLoginInfos()
        Console.WriteLine("Please enter the IP address of Ozeki Phone System XE.")
        ' Passing False lets an empty line through, which is what allows the default below to
        ' apply.
        Dim serverAddress = Read("Server address (default: 127.0.0.1)", False)
        If (String.IsNullOrEmpty(serverAddress)) Then
            serverAddress = "127.0.0.1"
        End If

        Console.WriteLine("Please enter the username and password of the user created in Ozeki Phone System XE")
        Dim username = Read("Username (default: admin)", False)
        If (String.IsNullOrEmpty(username)) Then
            username = "admin"
        End If

        ' The password is the only login value that must be non-empty; Read keeps asking until a
        ' line has text.
        Dim password = Read("Password", True)

        Login(serverAddress, username, password)
    End Sub

    ''' <summary>
    ''' Writes the prompt and name once, then reads lines; with readWhileEmpty False the first line
    ''' is returned as is, even if empty, while True loops until a non-empty line arrives.
    ''' Console.ReadLine gives Nothing at end of input, which String.IsNullOrEmpty treats as empty.
    ''' </summary>
    Function Read(ByVal inputName As String, ByVal readWhileEmpty As Boolean)
        Dim returnVal

        'Read input value to login
        Console.Write(prompt & inputName & ": ")
        While True
            Dim line = Console.ReadLine()
            If (Not readWhileEmpty) Then
                returnVal = line
                Exit While
            Else
                If Not String.IsNullOrEmpty(line) Then
                    returnVal = line
                    Exit While
                Else
                    Console.WriteLine(inputName & " cannot be empty.")
                    Console.Write(inputName & ":")
                End If
            End If
        End While
        Return returnVal
    End Function

    Sub Login(ByVal serverAddress, ByVal username, ByVal password)
        ' A fresh client per attempt, so after a failure ReadLoginInfos calls back in here and the
        ' next attempt uses a new client.
        client = New OpsClient

        AddHandler client.ErrorOccurred, AddressOf ErrorOccurred

        Console.WriteLine("Connecting...")

        ' Login returns a Boolean; False sends control back to ReadLoginInfos, so each failed
        ' attempt nests the retry one call deeper.
        Dim succesfullyConnected = client.Login(serverAddress, username, password)

        If (succesfullyConnected) Then
            Console.WriteLine("Successfully connected to {0} with username: {1}.", serverAddress, username)

            ' The extension is chosen before the prompt and handlers are set, because both need
            ' the extension object.
            apiExtension = GetAPIExtension()
            prompt = String.Format("[{0}@{1}]> ", apiExtension.ExtensionId, serverAddress)

            'Register events
            AddHandler apiExtension.IncomingCall, AddressOf apiextension_IncomingCall
            AddHandler apiExtension.MessageDelivered, AddressOf apiExtension_MessageDelivered
            AddHandler apiExtension.MessageSubmitted, AddressOf apiExtension_MessageSubmitted
            AddHandler apiExtension.MessageReceived, AddressOf apiExtension_MessageReceived
        Else
            Console.WriteLine("Connection fail try again.")
            Console.WriteLine("Please check whether the IP address is correct and the given user has right to use OPS SDK. This can be checked under PBX features/Preferences/User access profile.")
            ReadLoginInfos()
        End If

    End Sub

    Sub ErrorOccurred(ByVal sender As Object, ByVal e As ErrorInfo)
        Console.WriteLine(e.Message)
    End Sub

    'Handle incoming calls
    Sub apiextension_IncomingCall(ByVal sender As Object, ByVal e As Ozeki.VoIP.VoIPEventArgs(Of ICall))
        Console.WriteLine("Incoming call received from: " & e.Item.OtherParty)

        ' Only one call is tracked: an incoming call while phoneCall is set is rejected, otherwise
        ' it becomes phoneCall and is answered without asking.
        If (Not IsNothing(phoneCall)) Then
            'Reject call if already in another call
            Console.WriteLine("Another call in progress. Incoming call rejected automatically.")
            e.Item.Reject()
        Else
            'Answer incoming call automatically
            phoneCall = e.Item
            ' Audio and state handlers are wired before Accept, so they are in place before the
            ' call is answered.
            InitCall()
            phoneCall.Accept()
        End If
    End Sub

    Sub InitCall()
        AttachCallHandlers()
        SubscribeCallEvents()
    End Sub

    ''' <summary>
    ''' Each device is wired only if a default exists; with no speaker or microphone the call goes
    ''' on without that direction of audio.
    ''' </summary>
    Sub AttachCallHandlers()
        'Play call audio to sound card
        Dim speakerDevice = Speaker.GetDefaultDevice()
        If (Not IsNothing(speakerDevice)) Then
            phoneCall.ConnectAudioReceiver(speakerDevice)
            speakerDevice.Start()
        End If

        'Send audio from microphone
        Dim microphoneDevice = Microphone.GetDefaultDevice()
        If (Not IsNothing(microphoneDevice)) Then
            phoneCall.ConnectAudioSender(microphoneDevice)
            microphoneDevice.Start()
        End If
    End Sub

    ''' <summary>
    ''' Both handlers clear phoneCall, which is how a finished or failed call frees the module for
    ''' the next one.
    ''' </summary>
    Sub SubscribeCallEvents()
        AddHandler phoneCall.CallStateChanged, AddressOf call_CallStateChanged
        AddHandler phoneCall.CallErrorOccurred, AddressOf call_CallErrorOccured
    End Sub

    ''' <summary>
    ''' Asks until the client returns an extension for the number; each invalid entry recurses once
    ''' more, and the extension from the innermost successful call is passed back out to the caller.
    ''' </summary>
    Function GetAPIExtension()
        Console.WriteLine("Select API extension.")

        Dim extensionId = Read("API Extension phone number", True)
        Dim apiExtension = client.GetAPIExtension(extensionId)

        If IsNothing(apiExtension) Then
            Console.WriteLine("Invalid API Extension phone number.")
            Return GetAPIExtension()
        End If

        Return apiExtension
    End Function

    Private Sub call_CallErrorOccured(ByVal sender As Object, ByVal e As Ozeki.VoIP.VoIPEventArgs(Of OPSSDKCommon.Model.Call.CallError))
        'A call error has appeared. Clear the call, unless a newer one is tracked.
        If (sender Is phoneCall) Then
            phoneCall = Nothing
        End If
        Console.WriteLine("Call error occurred: {0}", e.Item)
    End Sub

    Sub call_CallStateChanged(ByVal sender As Object, ByVal e As Ozeki.VoIP.VoIPEventArgs(Of OPSSDKCommon.Model.Call.CallState))
        If (CallStateHelper.IsCallEnded(e.Item) AndAlso sender Is phoneCall) Then
            ' Clearing the call here lets call, callandsay and incoming calls work again after the
            ' other side hangs up. The end of a call already hung up leaves a newer call tracked.
            phoneCall = Nothing
        End If
        Console.WriteLine("Call state changed: {0}", e.Item)
    End Sub

    'read command cycle
#End Region

#Region "Parser"

    ''' <summary>
    ''' Runs until exit; each line is split by GetStringParts, the first part is lowercased as the
    ''' command name and the rest are passed on as parameters, so command names ignore case while
    ''' arguments keep theirs.
    ''' </summary>
    Sub ReadCommands()
        Console.WriteLine("This demo features the following commands.")
        Console.WriteLine("The first word specifies the name of the command followed by the mandatory command parameters.")
        ShowHelp()

        While True
            Console.Write(prompt)
            Dim line = Console.ReadLine()

            If (String.IsNullOrEmpty(line)) Then
                Continue While
            End If

            Dim stringParts = GetStringParts(line)
            ' A line of only spaces is not empty but yields no parts, so it is skipped here.
            If (stringParts.Count = 0) Then
                Continue While
            End If
            Dim command = stringParts(0).ToLower()
            stringParts.RemoveAt(0)

            'process different commands
            Select Case (command)
                Case "sendsms"
                    SendSMSMessage(stringParts)
                    Exit Select
                Case "call"
                    OutCall(stringParts)
                    Exit Select
                Case "callandsay"
                    CallAndSay(stringParts)
                    Exit Select
                Case "hangup"
                    HangupCall()
                    Exit Select
                Case "exit"
                    ' Ends the process with exit code 0 at once, without leaving the loop.
                    Environment.Exit(0)
                    Exit Select
                Case "help"
                    ShowHelp()
                    Exit Select
                Case Else
                    Console.WriteLine("Invalid command.")
                    Exit Select
            End Select
        End While
    End Sub

    ' Returns command details as a list, spliited based on spaces respecting quotation marks.
    Function GetStringParts(ByVal inputString As String) As List(Of String)
        Dim stringParts As New List(Of String)
        Dim currentString As String = String.Empty
        ' State 0 is outside quotes, where a space ends a part; state 1 is inside quotes, where
        ' spaces are kept. Quote characters are never copied. Example: sendsms 123 "hello there"
        ' gives sendsms, 123 and hello there.
        Dim readingState As Integer = 0

        For currentCharIndex As Integer = 0 To inputString.Length - 1
            Select Case readingState
                Case 0
                    If (inputString(currentCharIndex).Equals(" "c)) Then
                        Dim trimmedCurrentString = currentString.Trim()
                        If (Not trimmedCurrentString = String.Empty) Then
                            stringParts.Add(currentString.Trim())
                        End If
                        currentString = String.Empty
                    ElseIf (inputString(currentCharIndex).Equals(""""c)) Then
                        readingState = 1
                    Else
                        ' A quote does not end a part by itself, so ab"c d" becomes the single
                        ' part abc d, and an empty pair "" adds nothing.
                        currentString = currentString & inputString(currentCharIndex)
                    End If

                    Exit Select
                Case 1
                    If (inputString(currentCharIndex).Equals(""""c)) Then
                        readingState = 0
                    Else
                        currentString = currentString & inputString(currentCharIndex)
                    End If
                    Exit Select
            End Select
        Next

        ' Flushes the last part, which has no trailing space to end it; it is not trimmed here,
        ' and an unclosed quote simply runs to the end of the line.
        If (Not currentString = String.Empty) Then
            stringParts.Add(currentString)
        End If

        Return stringParts
    End Function

    'Displays the list of available commands.
    Sub ShowHelp()
        Console.WriteLine()
        Console.WriteLine("Available commands:")
        Console.WriteLine()
        Console.WriteLine("sendsms <recipient> <content>")
        Console.WriteLine("call <target>")
        Console.WriteLine("callandsay <target> <message>")
        Console.WriteLine("hangup")
        Console.WriteLine("help")
        Console.WriteLine("exit")
        Console.WriteLine()
    End Sub

#End Region

#Region "SendSMSMessage"

    Private Sub SendSMSMessage(ByVal parameters As List(Of String))
        ' Exactly two parts are required, so content with spaces must be quoted to stay one part.
        If (Not parameters.Count = 2) Then
            Console.WriteLine("Invalid sendsms parameters.")
            Return
        End If

        Dim message As New SMSMessage(parameters(0), parameters(1))
        Dim result = apiExtension.SendMessage(message)

        Dim rountingResult As String

        ' A Nothing result is printed as an empty result string instead of reading RoutingState.
        If (IsNothing(result)) Then
            rountingResult = String.Empty
        Else
            rountingResult = result.RoutingState.ToString()
        End If

        Console.WriteLine("SMS message sent. Message id: {0}, result: {1}", message.MessageId, rountingResult)
    End Sub

    'Handle message reports
    Private Sub apiExtension_MessageDelivered(ByVal sender As Object, ByVal e As OPSSDKCommon.Model.Message.MessageResultEventArgs)
        ' Raised by the extension once Login has wired the handler; it prints independently of
        ' whatever command the loop is reading.
        Console.WriteLine("Message delivery report received. Message id: {0}, result: {1}", e.CallbackId, e.Result)
    End Sub

    Private Sub apiExtension_MessageReceived(ByVal sender As Object, ByVal e As OPSSDKCommon.Model.Message.Message)
        Console.WriteLine("Message received from: {0}, content: {1}", e.Sender, e.Content)
    End Sub

    Private Sub apiExtension_MessageSubmitted(ByVal sender As Object, ByVal e As OPSSDKCommon.Model.Message.MessageResultEventArgs)
        Console.WriteLine("Message submit report received. Message id: {0}, result: {1}", e.CallbackId, e.Result)
    End Sub

#End Region

#Region "Call simple"

    Private Sub OutCall(ByVal parameters As List(Of String))
        ' The busy check comes before the parameter check, so a busy line is reported even when
        ' the parameters are wrong.
        If Not IsNothing(phoneCall) Then
            Console.WriteLine("Call already in progress. Please hangup the current call.")
            Return
        End If

        If Not (parameters.Count = 1) Then
            Console.WriteLine("Invalid call parameters.")
            Return
        End If

        ' Audio and handlers are wired before Start, in the same order used for incoming calls.
        phoneCall = apiExtension.CreateCall(parameters(0))
        InitCall()
        phoneCall.Start()
    End Sub

#End Region

#Region "Call and Say"

    Private Sub CallAndSay(ByVal Parameters As List(Of String))
        If Not IsNothing(phoneCall) Then
            Console.WriteLine("Call already in progress. Please hangup the current call.")
            Return
        End If

        If Not (Parameters.Count = 2) Then
            Console.WriteLine("Invalid callandsay parameters.")
            Return
        End If

        phoneCall = apiExtension.CreateCall(Parameters(0))
        ' Only the state and error handlers are attached; no speaker or microphone is wired, so
        ' the synthesizer is the only audio connected to this call.
        SubscribeCallEvents()
        ' When the spoken text finishes, the Stopped event runs HangupCall, which ends the call
        ' and clears phoneCall.
        Dim Synthesizer As New TextToSpeech()

        'Add event handler if TextToSpeech is stopped than hangup the call
        AddHandler Synthesizer.Stopped, AddressOf HangupCall

        'Add event handler when call state changed
        AddHandler phoneCall.CallStateChanged, Sub(sender As Object, e As Ozeki.VoIP.VoIPEventArgs(Of OPSSDKCommon.Model.Call.CallState))
                                                   'If the call enters to InCall state connect the audio sender with the text to speech object and start text.
                                                   If CallStateHelper.IsInCall(e.Item) Then
                                                       ' The lambda captures Parameters, so the message
                                                       ' text is sent only after the call reaches the
                                                       ' in-call state, not when it is dialled.
                                                       phoneCall.ConnectAudioSender(Synthesizer)
                                                       Synthesizer.AddAndStartText(Parameters(1))
                                                   End If
                                               End Sub
        phoneCall.Start()
    End Sub

    ''' <summary>
    ''' Does nothing when no call is tracked; serves both the hangup command and the synthesizer's
    ''' Stopped event.
    ''' </summary>
    Private Sub HangupCall()
        ' Read once, as the event thread may clear the field meanwhile.
        Dim currentCall = phoneCall
        If Not IsNothing(currentCall) Then
            currentCall.HangUp()
            ' Cleared here as well, so a new call can start right after hangup without waiting for
            ' the state change event.
            phoneCall = Nothing
        End If
    End Sub

#End Region

End Module
