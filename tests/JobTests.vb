' One test a job of InteropUserControl, through the stand-in server. On Mono each call takes about a minute.
Imports System.IO
Imports Xunit

Public Class ConnectTests
    <Fact>
    Public Sub ConnectAnswersAcknowledgementAndVersion()
        Dim Control As Object = CreateObject("RenneNo.InteropUserControl")
        Assert.Equal("ACKNOWLEDGED#" & GetType(InteropUserControl).Assembly.GetName().Version.ToString(), Control.InitServiceEndpoint(StandIn.Address(), "20"))
    End Sub

    <Fact>
    Public Sub ConnectWhereNothingListensReportsTheError()
        Dim Control As Object = CreateObject("RenneNo.InteropUserControl")
        ' FreePort stops its listener before it returns, so nothing answers there; the failure
        ' must come back as text starting ERROR - and not as a NullReferenceException's message,
        ' which begins Object reference.
        Dim Result As String = Control.InitServiceEndpoint("net.tcp://localhost:" & StandIn.FreePort() & "/SOAP/Client", "5")
        Assert.StartsWith("ERROR - ", Result)
        Assert.DoesNotContain("Object reference", Result)
    End Sub
End Class

Public Class ListTests
    <Fact>
    Public Sub AStartedSessionIsListed()
        Dim Id As String = StandIn.SharedSession.Value
        Dim Control As Object = CreateObject("RenneNo.InteropUserControl")
        ' The server lists each session as its id, a tab and its operator, so the session made
        ' with operator shared appears as <id><tab>shared.
        Assert.Contains(Id & vbTab & "shared", Control.RetrieveCurrentSubscribers(StandIn.Address(), ""))
    End Sub
End Class

Public Class StartTests
    <Fact>
    Public Sub TheServersSessionIdComesBack()
        Dim Id As String = StandIn.SharedSession.Value
        ' StartSession returns what the control wrote back into its first ByRef argument, which
        ' must equal the id the server printed when it made the session.
        Assert.Contains("Session " & Id & " shared", StandIn.Lines())
    End Sub

    <Fact>
    Public Sub AnEmptyOperatorGivesFalseAndTheServersText()
        Dim Control As Object = StandIn.Connected.Value
        Dim Parameter1 As String = "", Parameter2 As String = "", Parameter3 As String = ""
        ' The arguments are variables so late binding copies the ByRef values back; the empty
        ' operator makes the server answer ERROR - no operator was given, which must come back in
        ' Parameter3 with False.
        Assert.False(Control.StartBELMEVEL(Parameter1, Parameter2, Parameter3))
        Assert.Equal("ERROR - no operator was given", Parameter3)
    End Sub
End Class

Public Class TransactTests
    <Fact>
    Public Sub TheReplyEqualsALargeRequestAndThePerformanceLineIsWritten()
        Dim Id As String = StandIn.SharedSession.Value
        Dim Control As Object = StandIn.Connected.Value
        ' The numbers 0 to 14999 take 63890 digits and 14999 commas, 78889 characters, above
        ' 65536, the message size WCF bindings accept by default.
        Dim Request As String = String.Join(",", Enumerable.Range(0, 15000))
        Assert.True(Request.Length > 65536)
        ' This gives optl=1;TransactScreen;78889;78889, and TransactScreen is the text the test
        ' then seeks at the start of a line in the session's performance log.
        Dim Parameter1 As String = Id, Parameter2 As String = Request, Parameter3 As String = "optl=1;TransactScreen;" & Request.Length & ";" & Request.Length
        Assert.True(Control.Transact(Parameter1, Parameter2, Parameter3), Parameter3)
        ' The server decompresses the request and compresses it again as its reply, so Parameter2
        ' must come back unchanged.
        Assert.Equal(Request, Parameter2)
        Dim Log As String = Path.Combine(Path.GetTempPath(), "SYSPROCOMMLog_" & Id & "_Client.txt")
        Assert.Contains(File.ReadAllLines(Log), Function(l) l.StartsWith("TransactScreen "))
    End Sub
End Class

Public Class TransactWTests
    <Fact>
    Public Sub BytesRoundTrip()
        Dim Id As String = StandIn.SharedSession.Value
        Dim Control As Object = StandIn.Connected.Value
        ' Byte i is 7i mod 256, so i = 37 gives 3; since 7 is odd, the first 256 bytes take every
        ' value once.
        Dim Request As Byte() = Enumerable.Range(0, 1000).Select(Function(i) CByte((i * 7) Mod 256)).ToArray()
        Dim Parameter1 As String = Id, Parameter2W As Byte() = Request, Parameter3 As String = ""
        Assert.True(Control.TransactW(Parameter1, Parameter2W, Parameter3), Parameter3)
        Assert.Equal(Request, Parameter2W)
    End Sub
End Class

Public Class WaitCopyTests
    <Fact>
    Public Sub SendWritesIntoTheCurrentDirectoryOnlyAndFetchBringsAClientFile()
        Dim Control As Object = StandIn.Connect()
        Dim Id As String = StandIn.StartSession(Control, "copier")
        ' An empty WaitCopy starts this session's copy loop; the server answers it only when a job
        ' is queued or the keep-alive time runs out.
        Assert.True(Control.WaitCopy(Id, "", ""))
        File.WriteAllText(Path.Combine(StandIn.WorkFolder, "sent-" & Id), "from the server")
        File.WriteAllText(Path.Combine(StandIn.WorkFolder, "..", "outside-" & Id), "not for the client")
        ' The second name points one folder above the server's working folder; only the first file
        ' may reach the control's current directory.
        StandIn.Command("send " & Id & " sent-" & Id & " ../outside-" & Id)
        Dim Sent As String = Path.Combine(Environment.CurrentDirectory, "sent-" & Id)
        Assert.True(StandIn.WaitUntil(Function() File.Exists(Sent), 180))
        Assert.Equal("from the server", File.ReadAllText(Sent))
        Assert.False(File.Exists(Path.Combine(Environment.CurrentDirectory, "..", "outside-" & Id)))
        'The refused name goes back to the server with the next call.
        Assert.True(StandIn.WaitUntil(Function() StandIn.Lines().Contains("WaitCopy " & Id & " ERROR: The file path is outside the client directory: ../outside-" & Id), 180))

        File.WriteAllText(Path.Combine(Environment.CurrentDirectory, "fetched-" & Id), "from the client")
        ' The server keeps the fetch names once it delivers this job and writes the files under
        ' received only when the next WaitCopy brings them, so this takes two round trips.
        StandIn.Command("fetch " & Id & " fetched-" & Id)
        Dim Fetched As String = Path.Combine(StandIn.WorkFolder, "received", "fetched-" & Id)
        Assert.True(StandIn.WaitUntil(Function() File.Exists(Fetched), 300))
        Assert.True(StandIn.StopSession(Control, Id))
        Assert.Equal("from the client", File.ReadAllText(Fetched))
    End Sub
End Class

Public Class WaitCopyWTests
    <Fact>
    Public Sub SendThroughTheByteArrayLoop()
        Dim Control As Object = StandIn.Connect()
        Dim Id As String = StandIn.StartSession(Control, "bytecopier")
        Assert.True(Control.WaitCopyW(Id, New Byte() {}, ""))
        File.WriteAllText(Path.Combine(StandIn.WorkFolder, "sentW-" & Id), "bytes from the server")
        StandIn.Command("send " & Id & " sentW-" & Id)
        Dim Sent As String = Path.Combine(Environment.CurrentDirectory, "sentW-" & Id)
        Assert.True(StandIn.WaitUntil(Function() File.Exists(Sent), 180))
        Assert.True(StandIn.StopSession(Control, Id))
        Assert.Equal("bytes from the server", File.ReadAllText(Sent))
    End Sub
End Class

Public Class StopTests
    <Fact>
    Public Sub AStoppedSessionIsUnlistedAndItsCopyLoopEnds()
        Dim Control As Object = StandIn.Connect()
        Dim Id As String = StandIn.StartSession(Control, "stopper")
        Assert.True(Control.WaitCopy(Id, "", ""))
        Assert.True(StandIn.WaitUntil(Function() StandIn.Lines().Contains("WaitCopy " & Id & " "), 60))
        Assert.True(StandIn.StopSession(Control, Id))
        Assert.DoesNotContain(Id, Control.RetrieveCurrentSubscribers(StandIn.Address(), ""))
        ' SkipWhile keeps the log from the Stopped line on; the stop answers the pending wait with
        ' an error job, after which the control must send no more WaitCopy for this session.
        Dim AfterStop = StandIn.Lines().SkipWhile(Function(l) l <> "Stopped " & Id)
        Assert.NotEmpty(AfterStop)
        Assert.DoesNotContain(AfterStop, Function(l) l.StartsWith("WaitCopy " & Id))
        ' The session is already gone, so the server's TryRemove fails and this second stop gives
        ' False.
        Assert.False(StandIn.StopSession(Control, Id))
    End Sub
End Class
