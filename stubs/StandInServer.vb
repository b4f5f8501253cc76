' Stand-in for the communications server that ISYSPROCOMMClient and ISYSPROCOMMSettings describe.
' It is not the real server: it serves the contracts from what it receives and from copy jobs typed
' on its console (send <id> <file> ..., fetch <id> <name> ...).
' Usage: mono StandInServer.exe <port> [keep-alive seconds]
Imports System.Collections.Concurrent
Imports System.IO
Imports System.ServiceModel
Imports System.Threading.Tasks

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class StandInServer
    Implements ISYSPROCOMMClient, ISYSPROCOMMSettings

    Private Class CopyJob
        Public Files As List(Of Byte())
        Public Names As List(Of String)
        Public Direction As String
    End Class

    Private Class Session
        Public OperatorName As String
        Public Callback As ISYSPROCOMMClientCallback
        Public Jobs As New BlockingCollection(Of CopyJob)
        Public FetchNames As List(Of String)
    End Class

    Private ReadOnly Sessions As New ConcurrentDictionary(Of String, Session)
    Private ReadOnly Compression As New BELMEVELCompression(True)
    Private ReadOnly KeepAliveSeconds As Integer
    Private ReadOnly ReceivedFolder As String = Path.Combine(Environment.CurrentDirectory, "received")

    Public Sub New(ByVal KeepAliveSeconds As Integer)
        Me.KeepAliveSeconds = KeepAliveSeconds
        Directory.CreateDirectory(ReceivedFolder)
    End Sub

    Private Shared Function CurrentCallback() As ISYSPROCOMMClientCallback
        Return OperationContext.Current.GetCallbackChannel(Of ISYSPROCOMMClientCallback)()
    End Function

    Public Function GetSettingValue(SettingName As String, Parameter1 As String, Parameter2 As String) As String Implements ISYSPROCOMMSettings.GetSettingValue
        'Mono's net.tcp has no reliable session.
        If SettingName = "reliableSessionValue" Then Return "false"
        Return String.Empty
    End Function

    Public Function InitServerCommunication() As String Implements ISYSPROCOMMClient.InitServerCommunication
        Return "ACKNOWLEDGED"
    End Function

    Public Function RetrieveCurrentSubscribers() As String Implements ISYSPROCOMMClient.RetrieveCurrentSubscribers
        Return String.Join(Environment.NewLine, Sessions.Select(Function(s) s.Key & vbTab & s.Value.OperatorName))
    End Function

    Public Function StartBELMEVEL(Parameter1 As String, Parameter2 As String, Parameter3 As String) As String Implements ISYSPROCOMMClient.StartBELMEVEL
        Dim OperatorName As String = If(Parameter1, "").Split("#"c)(0)
        If OperatorName = "" Then Return "ERROR - no operator was given"
        Dim Id As String = Guid.NewGuid().ToString("N")
        Dim NewSession As New Session With {.OperatorName = OperatorName, .Callback = CurrentCallback()}
        Sessions(Id) = NewSession
        Console.WriteLine("Session " & Id & " " & OperatorName)
        Task.Run(Sub() NewSession.Callback.ClientStartBELMEVELCallback(Id, Parameter2, ""))
        Return String.Empty
    End Function

    Public Function PingClient(Parameter1 As String) As String Implements ISYSPROCOMMClient.PingClient
        Return If(Sessions.ContainsKey(Parameter1), Parameter1, String.Empty)
    End Function

    Public Function Transact(Parameter1 As String, Parameter2 As Byte(), Parameter3 As String) As Boolean Implements ISYSPROCOMMClient.Transact
        If Not Sessions.ContainsKey(Parameter1) Then Return False
        'The stand-in echoes the request's data.
        Dim Reply As Byte() = Compression.CompressBytes(Compression.UncompressBytes(Parameter2))
        Dim Callback = CurrentCallback()
        Task.Run(Sub() Callback.ClientTransactCallback(Parameter1, Reply, ""))
        Return True
    End Function

    Public Function StopBELMEVEL(Parameter1 As String, Parameter2 As Byte(), Parameter3 As String) As Boolean Implements ISYSPROCOMMClient.StopBELMEVEL
        Dim Stopped As Session = Nothing
        If Not Sessions.TryRemove(Parameter1, Stopped) Then Return False
        Console.WriteLine("Stopped " & Parameter1)
        'Answers a WaitCopy that still waits for this session.
        Stopped.Jobs.Add(New CopyJob With {.Direction = "ERROR - the session was stopped"})
        Return True
    End Function

    Public Function WaitCopy(Parameter1 As String, Parameter2 As List(Of Byte()), Parameter3 As List(Of String), Parameter4 As String) As Boolean Implements ISYSPROCOMMClient.WaitCopy
        Console.WriteLine("WaitCopy " & Parameter1 & " " & Parameter4)
        Dim Callback = CurrentCallback()
        Dim Current As Session = Nothing
        If Not Sessions.TryGetValue(Parameter1, Current) Then
            Task.Run(Sub() Callback.ClientWaitCopyCallback(Parameter1, Nothing, Nothing, "ERROR - unknown session"))
            Return False
        End If
        If Parameter4 = "ClientToServer" AndAlso Parameter2 IsNot Nothing AndAlso Current.FetchNames IsNot Nothing Then
            For i As Integer = 0 To Math.Min(Parameter2.Count, Current.FetchNames.Count) - 1
                Dim Target As String = Path.Combine(ReceivedFolder, Path.GetFileName(Current.FetchNames(i)))
                File.WriteAllBytes(Target, Compression.UncompressBytes(Parameter2(i)))
                Console.WriteLine("Received " & Target)
            Next
            Current.FetchNames = Nothing
        End If
        Task.Run(Sub()
                     Dim Job As CopyJob = Nothing
                     If Not Current.Jobs.TryTake(Job, KeepAliveSeconds * 1000) Then
                         Job = New CopyJob With {.Files = New List(Of Byte()), .Names = New List(Of String) From {"KEEPALIVE"}, .Direction = "ServerToClient"}
                     End If
                     If Job.Direction = "ClientToServer" Then Current.FetchNames = Job.Names
                     Callback.ClientWaitCopyCallback(Parameter1, Job.Files, Job.Names, Job.Direction)
                 End Sub)
        Return True
    End Function

    'A console line "send <id> <file> ..." or "fetch <id> <name> ..." queues a copy job for that session.
    Public Sub QueueCopyJob(ByVal Line As String)
        Dim Words As String() = Line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim Target As Session = Nothing
        If Words.Length < 3 OrElse Not Sessions.TryGetValue(Words(1), Target) Then
            Console.WriteLine("ERROR - usage: send|fetch <session id> <file> ...")
            Return
        End If
        Dim Names As List(Of String) = Words.Skip(2).ToList()
        Try
            If Words(0) = "send" Then
                Dim Files As List(Of Byte()) = Names.Select(Function(n) Compression.CompressBytes(File.ReadAllBytes(n))).ToList()
                Target.Jobs.Add(New CopyJob With {.Files = Files, .Names = Names, .Direction = "ServerToClient"})
            ElseIf Words(0) = "fetch" Then
                Target.Jobs.Add(New CopyJob With {.Names = Names, .Direction = "ClientToServer"})
            Else
                Console.WriteLine("ERROR - unknown command " & Words(0))
            End If
        Catch ex As Exception
            Console.WriteLine("ERROR - " & ex.Message)
        End Try
    End Sub

    Public Shared Sub Main(ByVal Args As String())
        'Each open session holds a pool thread; Mono adds threads slowly while the CPU is busy.
        Threading.ThreadPool.SetMinThreads(200, 200)
        Dim Server As New StandInServer(If(Args.Length > 1, Integer.Parse(Args(1)), 60))
        Dim Binding As New NetTcpBinding(SecurityMode.None)
        Binding.MaxReceivedMessageSize = Int32.MaxValue
        Binding.MaxBufferSize = Int32.MaxValue
        Binding.ReaderQuotas.MaxStringContentLength = Int32.MaxValue
        Binding.ReaderQuotas.MaxArrayLength = Int32.MaxValue
        Binding.ReaderQuotas.MaxBytesPerRead = Int32.MaxValue
        Binding.ReceiveTimeout = TimeSpan.FromDays(2)
        Dim BaseAddress As New Uri("net.tcp://localhost:" & Integer.Parse(Args(0)) & "/SOAP/")
        Dim Host As New ServiceHost(Server, BaseAddress)
        Dim OwnAccept As Channels.CustomBinding = OwnAcceptTcpTransport.Apply(Binding)
        Host.AddServiceEndpoint(GetType(ISYSPROCOMMClient), OwnAccept, "Client")
        Host.AddServiceEndpoint(GetType(ISYSPROCOMMSettings), OwnAccept, "Settings")
        'Mono's host takes no new channel while ten are open; the control keeps one open for each session.
        Host.Description.Behaviors.Add(New Description.ServiceThrottlingBehavior With {
            .MaxConcurrentCalls = 1000, .MaxConcurrentSessions = 1000, .MaxConcurrentInstances = 1000})
        Host.Open()
        Console.WriteLine("Listening on " & BaseAddress.ToString() & "Client")
        'Copy jobs come from the console; the end of its input ends the stand-in.
        Dim Line As String = Console.ReadLine()
        While Line IsNot Nothing
            Server.QueueCopyJob(Line)
            Line = Console.ReadLine()
        End While
        Host.Abort()
    End Sub

End Class
