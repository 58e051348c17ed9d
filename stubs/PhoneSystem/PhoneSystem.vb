' Stand-in for the phone system server: it lets the listed users in, hands the listed API
' extension numbers to the clients that ask for them, and routes messages, calls and audio
' between those clients. Started as: PhoneSystem name:password ... number ...
Module PhoneSystem

    Private ReadOnly users As New Dictionary(Of String, String)
    Private ReadOnly numbers As New HashSet(Of String)
    Private ReadOnly holders As New Dictionary(Of String, Peer)
    ' A call's id, and its caller and callee.
    Private ReadOnly calls As New Dictionary(Of String, Peer())
    Private ReadOnly gate As New Object

    Sub Main(args As String())
        For Each arg In args
            Dim user = arg.Split(":"c, 2)
            If user.Length = 2 Then
                users(user(0)) = user(1)
            Else
                numbers.Add(arg)
            End If
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, OpsClient.Port)
        listener.Start()
        Console.WriteLine("Phone system listening on 127.0.0.1:{0}", OpsClient.Port)
        While True
            Dim peer As New Peer(listener.AcceptTcpClient())
            Dim peerThread As New Thread(Sub() Serve(peer)) With {.IsBackground = True}
            peerThread.Start()
        End While
    End Sub

    Private Sub Serve(peer As Peer)
        Using peer.Connection
            Try
                Dim login = (peer.Reader.ReadLine() & "").Split(" "c, 3)
                Dim password As String = Nothing
                Dim allowed = login.Length = 3 AndAlso login(0) = "LOGIN" AndAlso users.TryGetValue(login(1), password) AndAlso password = login(2)
                Console.WriteLine("Login of {0} {1}", login.ElementAtOrDefault(1), If(allowed, "taken", "refused"))
                peer.Send("LOGIN " & If(allowed, "OK", "FAIL"))
                If Not allowed Then
                    Return
                End If
                Dim line = peer.Reader.ReadLine()
                While line IsNot Nothing
                    SyncLock gate
                        Handle(peer, line)
                    End SyncLock
                    line = peer.Reader.ReadLine()
                End While
            Catch ex As IOException
            End Try
            SyncLock gate
                Leave(peer)
            End SyncLock
        End Using
    End Sub

    Private Sub Handle(peer As Peer, line As String)
        Dim parts = line.Split(" "c, 3)
        Dim key = parts(1)
        Dim rest = parts.ElementAtOrDefault(2)
        Dim other As Peer = Nothing
        Dim pair As Peer() = Nothing
        Select Case parts(0)
            Case "EXT"
                Dim listed = numbers.Contains(key)
                If listed Then
                    holders(key) = peer
                    peer.Number = key
                End If
                Console.WriteLine("API extension {0} {1}", key, If(listed, "taken", "refused"))
                peer.Send("EXT " & If(listed, "OK", "FAIL"))
            Case "MSG"
                Dim fields = rest.Split(" "c, 2)
                Dim routed = holders.TryGetValue(fields(0), other)
                Console.WriteLine("Message {0} from {1} to {2} {3}: {4}", key, peer.Number, fields(0), If(routed, "routed", "not routed"), fields(1))
                If routed Then
                    other.Send(String.Join(" ", "RECV", key, peer.Number, fields(1)))
                End If
                peer.Send("ROUTE " & If(routed, "Routed", "NotRouted"))
                ' The reports come after the answer, as a network's would.
                Task.Delay(100).ContinueWith(Sub()
                                                 peer.Send(String.Join(" ", "SUBMIT", key, If(routed, "Success", "Failed")))
                                                 If routed Then
                                                     peer.Send(String.Join(" ", "DELIVER", key, "Success"))
                                                 End If
                                             End Sub)
            Case "CALL"
                If holders.TryGetValue(rest, other) Then
                    pair = {peer, other}
                    calls(key) = pair
                    other.Send(String.Join(" ", "RING", key, peer.Number))
                    Notify(key, "Ringing", pair, callerOnly:=True)
                Else
                    Console.WriteLine("Call {0} from {1} to {2}: NumberNotFound", key, peer.Number, rest)
                    peer.Send(String.Join(" ", "CALLERROR", key, "NumberNotFound"))
                End If
            Case "ACCEPT"
                If calls.TryGetValue(key, pair) Then
                    Notify(key, "InCall", pair)
                End If
            Case "REJECT", "HANGUP"
                If calls.Remove(key, pair) Then
                    Notify(key, If(parts(0) = "REJECT", "Rejected", "Completed"), pair)
                End If
            Case "AUDIO"
                If calls.TryGetValue(key, pair) Then
                    other = If(pair(0) Is peer, pair(1), pair(0))
                    Console.WriteLine("Audio on call {0} from {1} to {2}: {3} bytes", key, peer.Number, other.Number, Convert.FromBase64String(rest).Length)
                    other.Send(line)
                End If
        End Select
    End Sub

    Private Sub Notify(key As String, state As String, pair As Peer(), Optional callerOnly As Boolean = False)
        Console.WriteLine("Call {0} from {1} to {2}: {3}", key, pair(0).Number, pair(1).Number, state)
        For Each side In pair.Take(If(callerOnly, 1, 2))
            side.Send(String.Join(" ", "STATE", key, state))
        Next
    End Sub

    ' Frees the number of a client that went away and ends its calls.
    Private Sub Leave(peer As Peer)
        Dim holder As Peer = Nothing
        If holders.TryGetValue(peer.Number, holder) AndAlso holder Is peer Then
            holders.Remove(peer.Number)
        End If
        For Each ended In calls.Where(Function(entry) entry.Value.Contains(peer)).ToList()
            Notify(ended.Key, "Completed", ended.Value)
            calls.Remove(ended.Key)
        Next
        Console.WriteLine("Client of {0} left", peer.Number)
    End Sub

    Private Class Peer
        Public ReadOnly Connection As TcpClient
        Public ReadOnly Reader As StreamReader
        Private ReadOnly writer As StreamWriter
        Public Number As String = String.Empty

        Public Sub New(connection As TcpClient)
            Me.Connection = connection
            Reader = New StreamReader(connection.GetStream())
            writer = New StreamWriter(connection.GetStream()) With {.AutoFlush = True}
        End Sub

        ' A client that has gone away is cleaned up by its own thread.
        Public Sub Send(line As String)
            Try
                SyncLock writer
                    writer.WriteLine(line)
                End SyncLock
            Catch ex As IOException
            End Try
        End Sub
    End Class

End Module
