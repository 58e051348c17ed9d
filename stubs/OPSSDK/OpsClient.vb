' Stand-in for the SDK's client: it talks to the phone system stand-in (stubs/PhoneSystem) over
' one TCP connection, a line of text for each request, answer or event.
Namespace OPSSDK

    Public Class OpsClient
        ''' <summary>The port that the phone system stand-in listens on.</summary>
        Public Const Port As Integer = 7878

        Public Event ErrorOccurred As EventHandler(Of ErrorInfo)

        Private connection As TcpClient
        Private reader As StreamReader
        Private writer As StreamWriter
        Private extension As OpsExtension
        Private ReadOnly answers As New BlockingCollection(Of String)

        Public Function Login(serverAddress As String, username As String, password As String) As Boolean
            Try
                connection = New TcpClient(serverAddress, Port)
            Catch ex As SocketException
                RaiseEvent ErrorOccurred(Me, New ErrorInfo(String.Format("Could not connect to the phone system at {0}:{1}: {2}", serverAddress, Port, ex.Message)))
                Return False
            End Try
            reader = New StreamReader(connection.GetStream())
            writer = New StreamWriter(connection.GetStream()) With {.AutoFlush = True}
            Send(String.Join(" ", "LOGIN", username, password))
            If reader.ReadLine() <> "LOGIN OK" Then
                connection.Close()
                Return False
            End If
            Dim readingThread As New Thread(AddressOf ReadEvents) With {.IsBackground = True}
            readingThread.Start()
            Return True
        End Function

        Public Function GetAPIExtension(extensionId As String) As IAPIExtension
            If Request("EXT " & extensionId) <> "OK" Then
                Return Nothing
            End If
            extension = New OpsExtension(Me, extensionId)
            Return extension
        End Function

        Friend Sub Send(line As String)
            SyncLock writer
                writer.WriteLine(line)
            End SyncLock
        End Sub

        ' Sends a request and waits for the phone system's answer to it.
        Friend Function Request(line As String) As String
            Send(line)
            Return answers.Take()
        End Function

        ' Answers go to the waiting request; events are raised here, on the reading thread.
        Private Sub ReadEvents()
            Try
                Dim line = reader.ReadLine()
                While line IsNot Nothing
                    Dim parts = line.Split(" "c, 4)
                    If parts(0) = "EXT" OrElse parts(0) = "ROUTE" Then
                        answers.Add(parts(1))
                    Else
                        extension.Handle(parts)
                    End If
                    line = reader.ReadLine()
                End While
            Catch ex As IOException
            End Try
            RaiseEvent ErrorOccurred(Me, New ErrorInfo("The connection to the phone system was lost."))
        End Sub
    End Class

    Public Class ErrorInfo
        Friend Sub New(message As String)
            Me.Message = message
        End Sub

        Public ReadOnly Property Message As String
    End Class

End Namespace
