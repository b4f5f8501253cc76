' Starts the stand-in server of stubs/ once for all tests, on a free port, and calls the control as the host does.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

Public Module StandIn
    ''' <summary>
    ''' A new folder name each run, so files from earlier runs cannot satisfy the tests' checks.
    ''' </summary>
    Public ReadOnly WorkFolder As String = Path.Combine(Path.GetTempPath(), "standin-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Output As New List(Of String)
    ''' <summary>
    ''' The server starts once, on the first Address or Command call, under Lazy's default
    ''' thread-safe mode.
    ''' </summary>
    Private ReadOnly Server As New Lazy(Of Process)(AddressOf StartServer)
    Private Port As Integer
    'One connected control and one session serve the tests that neither copy nor stop.
    Public ReadOnly Connected As New Lazy(Of Object)(AddressOf Connect)
    Public ReadOnly SharedSession As New Lazy(Of String)(Function() StartSession(Connected.Value, "shared"))

    Public Function FreePort() As Integer
        ' Port 0 lets the system pick a free port; the listener stops before the number is
        ' returned, so the port is free but not held.
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        FreePort = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
    End Function

    Private Function StartServer() As Process
        'Each open duplex channel of the control holds a pool thread; Mono adds threads slowly while the CPU is busy.
        Threading.ThreadPool.SetMinThreads(200, 200)
        Directory.CreateDirectory(WorkFolder)
        Port = FreePort()
        Dim Exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "StandInServer.exe")
        'No keep-alive during the tests: a copy loop gets only the jobs that its test sends.
        Dim Info As New ProcessStartInfo("mono", """" & Exe & """ " & Port & " 3600") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .WorkingDirectory = WorkFolder}
        ' A keep-alive of 3600 seconds makes the server's TryTake wait 3,600,000 ms before it
        ' sends a KEEPALIVE job; the working folder makes its received folder and the relative
        ' names of send commands resolve under WorkFolder.
        Dim Started As Process = Process.Start(Info)
        ' The handler is added before BeginOutputReadLine so no line is missed; Data is Nothing
        ' when the output ends.
        AddHandler Started.OutputDataReceived, Sub(sender, e)
                                                   If e.Data Is Nothing Then Return
                                                   SyncLock Output
                                                       Output.Add(e.Data)
                                                   End SyncLock
                                               End Sub
        Started.BeginOutputReadLine()
        Assert.True(WaitUntil(Function() Lines().Any(Function(l) l.StartsWith("Listening")), 60), "the stand-in did not start")
        Return Started
    End Function

    Public Function Address() As String
        ' Reading Server.Value first starts the server and so sets Port.
        Dim Unused As Process = Server.Value
        Return "net.tcp://localhost:" & Port & "/SOAP/Client"
    End Function

    Public Function Lines() As List(Of String)
        ' A copy is made under the lock, since the output handler adds lines on another thread.
        SyncLock Output
            Return New List(Of String)(Output)
        End SyncLock
    End Function

    Public Sub Command(ByVal Line As String)
        ' The lock keeps lines from tests running in parallel whole, and Flush sends each one at
        ' once.
        SyncLock Server
            Server.Value.StandardInput.WriteLine(Line)
            Server.Value.StandardInput.Flush()
        End SyncLock
    End Sub

    Public Function WaitUntil(ByVal Condition As Func(Of Boolean), ByVal Seconds As Integer) As Boolean
        Dim Deadline As DateTime = DateTime.Now.AddSeconds(Seconds)
        ' Polls every 500 ms and checks the condition before the deadline, so a condition that is
        ' already true returns True at once.
        While Not Condition()
            If DateTime.Now > Deadline Then Return False
            Threading.Thread.Sleep(500)
        End While
        Return True
    End Function

    Public Function Connect() As Object
        Dim Control As Object = CreateObject("RenneNo.InteropUserControl")
        Dim Acknowledgement As String = Control.InitServiceEndpoint(Address(), "20")
        Assert.StartsWith("ACKNOWLEDGED#", Acknowledgement)
        Return Control
    End Function

    Public Function StartSession(ByVal Control As Object, ByVal OperatorName As String) As String
        Dim Parameter1 As String = OperatorName, Parameter2 As String = "", Parameter3 As String = ""
        ' Parameter3 serves as the failure message; the control must replace the operator in
        ' Parameter1 with the session id.
        Assert.True(Control.StartBELMEVEL(Parameter1, Parameter2, Parameter3), Parameter3)
        Return Parameter1
    End Function

    Public Function StopSession(ByVal Control As Object, ByVal Id As String) As Boolean
        Dim Parameter1 As String = Id, Parameter2 As String = "", Parameter3 As String = ""
        Return Control.StopBELMEVEL(Parameter1, Parameter2, Parameter3)
    End Function

End Module
