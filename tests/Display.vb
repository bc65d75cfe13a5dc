Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Threading

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program and its back end (stubs/server) started as processes, as the README starts them, with a local folder
''' of their own; the window is read from what the program prints.
''' </summary>
Public NotInheritable Class Display
    Implements IDisposable

    Private Shared ReadOnly s_till As New HttpClient(New HttpClientHandler With {.UseProxy = False})
    Private ReadOnly c_processes As New List(Of Process)
    Private ReadOnly c_screen As New StringBuilder
    Private c_seen As Integer

    Public ReadOnly LocalFolder As String = Directory.CreateTempSubdirectory("posmon").FullName
    Public ReadOnly Data As String = Directory.CreateTempSubdirectory("posmon-data").FullName
    Public Shared ReadOnly Host As String = Net.Dns.GetHostName.ToLower

    ''' <summary>
    ''' Starts the back end with a copy of its data in <see cref="Data"/>, where a test may change it.
    ''' </summary>
    Public Function StartServer(Optional port As Integer = 8080, Optional monitor As String = Nothing) As Process
        Directory.CreateDirectory(Path.Combine(Data, "content"))
        For Each file In Directory.GetFiles(Path.Combine(AppContext.BaseDirectory, "data"), "*", SearchOption.AllDirectories)
            IO.File.Copy(file, Path.Combine(Data, Path.GetRelativePath(Path.Combine(AppContext.BaseDirectory, "data"), file)))
        Next
        If monitor IsNot Nothing Then IO.File.WriteAllText(Path.Combine(Data, "monitor.xml"), monitor)
        Dim server = Start("server.dll", port & " " & Data, New Dictionary(Of String, String))
        server.StandardOutput.ReadLine()
        server.StandardOutput.BaseStream.CopyToAsync(Stream.Null)
        Return server
    End Function

    Public Sub StartApp(Optional proxyPort As Integer = 8080, Optional noProxy As String = "", Optional culture As String = Nothing)
        Dim environment As New Dictionary(Of String, String) From {
            {"LOCAL_FOLDER", LocalFolder}, {"http_proxy", "http://127.0.0.1:" & proxyPort}, {"no_proxy", noProxy}}
        If culture IsNot Nothing Then environment("LC_ALL") = culture
        Dim process = Start("iotposmon.dll", "", environment)
        AddHandler process.OutputDataReceived, Sub(sender, e)
                                                   SyncLock c_screen
                                                       c_screen.Append(e.Data & vbLf)
                                                   End SyncLock
                                               End Sub
        process.BeginOutputReadLine()
    End Sub

    Private Function Start(program As String, arguments As String, environment As Dictionary(Of String, String)) As Process
        Dim info As New ProcessStartInfo("dotnet", Path.Combine(AppContext.BaseDirectory, program) & " " & arguments) With {
            .RedirectStandardOutput = True, .RedirectStandardError = True}
        For Each pair In environment
            info.Environment(pair.Key) = pair.Value
        Next
        Dim process = Diagnostics.Process.Start(info)
        process.BeginErrorReadLine()
        c_processes.Add(process)
        Return process
    End Function

    ''' <summary>
    ''' Sends a request to the program's control server, as the till does, and returns the reply.
    ''' </summary>
    Public Function Send(pathAndQuery As String) As String
        Return s_till.GetStringAsync("http://127.0.0.1:8887" & pathAndQuery).Result
    End Function

    ''' <summary>
    ''' Waits for the next window that the program prints with a line starting with each of the given ones.
    ''' </summary>
    Public Function WaitFor(ParamArray lines As String()) As String
        Return WaitFor(90, lines)
    End Function

    Public Function WaitFor(seconds As Integer, ParamArray lines As String()) As String
        Dim deadline = Date.Now.AddSeconds(seconds)
        Do
            SyncLock c_screen
                Dim frames = c_screen.ToString.Split(vbLf & vbLf)
                For i = c_seen To frames.Length - 2
                    Dim frame = frames(i)
                    If lines.All(Function(l) frame.Split(vbLf).Any(Function(f) f.StartsWith(l))) Then
                        c_seen = i + 1
                        Return frame
                    End If
                Next
                If Date.Now > deadline Then Throw New TimeoutException("No window with " & String.Join(" | ", lines) & " in" & vbLf & c_screen.ToString)
            End SyncLock
            Thread.Sleep(100)
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each process In c_processes
            process.Kill(True)
            process.WaitForExit()
        Next
        Directory.Delete(LocalFolder, True)
        Directory.Delete(Data, True)
    End Sub
End Class
