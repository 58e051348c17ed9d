' Runs a built program of this repository as a child process: types lines at it and waits for
' what it prints.
Public Class ConsoleRun
    Implements IDisposable

    Private ReadOnly child As Process
    Private ReadOnly output As New StringBuilder()
    ' Where the next wait starts to look.
    Private seen As Integer

    Public Sub New(assembly As String, ParamArray args As String())
        Dim info As New ProcessStartInfo("dotnet") With {.RedirectStandardInput = True, .RedirectStandardOutput = True}
        info.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, assembly & ".dll"))
        For Each arg In args
            info.ArgumentList.Add(arg)
        Next
        child = Process.Start(info)
        Task.Run(Sub()
                     Dim buffer(4095) As Char
                     Dim count = child.StandardOutput.Read(buffer, 0, buffer.Length)
                     While count > 0
                         SyncLock output
                             output.Append(buffer, 0, count)
                         End SyncLock
                         count = child.StandardOutput.Read(buffer, 0, buffer.Length)
                     End While
                 End Sub)
    End Sub

    ''' <summary>Starts the program, logs in with the stand-in's user and takes the extension.</summary>
    Public Shared Function LoggedIn(extension As String) As ConsoleRun
        Dim run As New ConsoleRun("OPSSimpleExamplesVisualBasic")
        run.Type("", "", "secret", extension)
        run.WaitFor("[" & extension & "@127.0.0.1]> ")
        Return run
    End Function

    Public Sub Type(ParamArray lines As String())
        For Each line In lines
            child.StandardInput.WriteLine(line)
        Next
    End Sub

    ''' <summary>Waits for a match of the pattern after the last one found, and returns it.</summary>
    Public Function WaitFor(pattern As String, Optional isRegex As Boolean = False) As Match
        Dim deadline = DateTime.Now.AddSeconds(15)
        Do
            SyncLock output
                Dim found = New Regex(If(isRegex, pattern, Regex.Escape(pattern))).Match(output.ToString(), seen)
                If found.Success Then
                    seen = found.Index + found.Length
                    Return found
                End If
                If DateTime.Now > deadline Then
                    Throw New TimeoutException("Not printed: " & pattern & vbLf & "Printed: " & output.ToString())
                End If
            End SyncLock
            Threading.Thread.Sleep(50)
        Loop
    End Function

    Public ReadOnly Property Printed As String
        Get
            SyncLock output
                Return output.ToString()
            End SyncLock
        End Get
    End Property

    Public Function ExitCode() As Integer
        Assert.True(child.WaitForExit(15000), "The program did not end.")
        Return child.ExitCode
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not child.HasExited Then
            child.Kill()
            child.WaitForExit()
        End If
    End Sub
End Class

''' <summary>The phone system stand-in, with user admin:secret and extensions 100, 101 and 102.</summary>
Public Class PhoneSystemFixture
    Implements IDisposable

    Public ReadOnly Server As New ConsoleRun("PhoneSystem", "admin:secret", "100", "101", "102")

    Public Sub New()
        Server.WaitFor("listening")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
    End Sub
End Class
