' The rules that the jobs rest on: the block format, the performance log, the binding's timeouts file, the recorder and the callbacks' results.
Imports System.IO
Imports System.Reflection
Imports System.ServiceModel
Imports Xunit

Public Class CompressionTests
    Private ReadOnly Compression As New BELMEVELCompression(True)

    <Fact>
    Public Sub StringsAndBytesRoundTrip()
        For Each Text As String In {"short", String.Join(" ", Enumerable.Range(0, 5000))}
            Assert.Equal(Text, Compression.UncompressString(Compression.CompressString(Text)))
            ' Every character here is ASCII, so AscW fits in a byte and the byte path gets the
            ' same data as the string path.
            Dim Bytes As Byte() = Text.Select(Function(c) CByte(AscW(c))).ToArray()
            Assert.Equal(Bytes, Compression.UncompressBytes(Compression.CompressBytes(Bytes)))
        Next
    End Sub

    <Fact>
    Public Sub TheFlagByteFollowsSizeAndGain()
        Dim ShortBlock As Byte() = Compression.CompressString(New String("a"c, 199))
        Assert.Equal(0, ShortBlock(0))
        Assert.Equal(199, BitConverter.ToInt32(ShortBlock, 1))
        ' A 199-character text is kept as it is: flag 0, its length 199 as an Int32 at offset 1,
        ' then the 199 bytes, 1 + 4 + 199 = 204.
        Assert.Equal(204, ShortBlock.Length)

        Dim LongBlock As Byte() = Compression.CompressString(New String("a"c, 5000))
        ' 5000 repeated characters shrink, so the flag is 255 while the Int32 after it still holds
        ' the length before compression.
        Assert.Equal(255, LongBlock(0))
        Assert.Equal(5000, BitConverter.ToInt32(LongBlock, 1))
        Assert.True(LongBlock.Length < 5000)

        Dim Noise As Byte() = New Byte(999) {}
        ' A fixed seed gives the same noise each run; it does not shrink, so it keeps flag 0, the
        ' length and the 1000 bytes, 1005 in all.
        Dim Generator As New Random(7)
        Generator.NextBytes(Noise)
        Dim Kept As Byte() = Compression.CompressBytes(Noise)
        Assert.Equal(0, Kept(0))
        Assert.Equal(1005, Kept.Length)
    End Sub

    <Fact>
    Public Sub ABlockWithAnUnknownFlagIsRefused()
        ' Flag 7 is neither 0 nor 255, while the length 3 and the three data bytes that follow it
        ' are well formed.
        Dim Block As Byte() = {7, 3, 0, 0, 0, 1, 2, 3}
        Assert.Equal("The data block passed to the service is corrupt.", Assert.Throws(Of Exception)(Function() Compression.UncompressString(Block)).Message)
        Assert.Equal("The data block passed to the service is corrupt.", Assert.Throws(Of Exception)(Function() Compression.UncompressBytes(Block)).Message)
    End Sub

    <Fact>
    Public Sub AnEmptyInputRoundTrips()
        Assert.Equal("", Compression.UncompressString(Compression.CompressString("")))
        Assert.Empty(Compression.UncompressBytes(Compression.CompressBytes(New Byte() {})))
    End Sub
End Class

Public Class PerformanceLogTests
    Private Shared Function LogOf(ByVal Session As String) As String
        Return Path.Combine(Path.GetTempPath(), "SYSPROCOMMLog_" & Session & "_Client.txt")
    End Function

    <Fact>
    Public Sub CalculateBytesWritesTheHeaderAndTheSavings()
        Dim Session As String = Guid.NewGuid().ToString("N")
        ' LoggingPerformanceRequired is shared, so each test sets it first; both tests sit in one
        ' class, which xUnit runs one test at a time.
        Helper.LoggingPerformanceRequired = True
        Helper.CalculateBytes(Session, "Screen", 1000, 800, 250)
        Dim Lines As String() = File.ReadAllLines(LogOf(Session))
        Assert.Equal(2, Lines.Length)
        Assert.StartsWith("ScreensetName", Lines(0))
        Assert.StartsWith("Screen ", Lines(1))
        ' The expected line holds the three sizes and 75%, which matches 1 - 250/1000.
        Assert.Contains(" 1000      800      250     75% ", Lines(1))
    End Sub

    <Fact>
    Public Sub WithoutLoggingNoFileIsWritten()
        Dim Session As String = Guid.NewGuid().ToString("N")
        Helper.LoggingPerformanceRequired = False
        Helper.CalculateBytes(Session, "Screen", 1000, 800, 250)
        Assert.False(File.Exists(LogOf(Session)))
    End Sub
End Class

Public Class BindingTests
    <Fact>
    Public Sub TheTimeoutsFileSetsTheOpenTimeout()
        ' The path is joined with a backslash, so the file sits beside the control's assembly
        ' under Windows path rules.
        Dim TimeoutsFile As String = Path.GetDirectoryName(GetType(InteropUserControl).Assembly.Location) & "\SYSPROSCSTimeouts.txt"
        Dim CreateClientBinding As MethodInfo = GetType(InteropUserControl).GetMethod("CreateClientBinding", BindingFlags.NonPublic Or BindingFlags.Instance)
        Try
            File.WriteAllText(TimeoutsFile, "opentimeout=00:01:15")
            ' CreateClientBinding is private and reached by reflection on a fresh control;
            ' 00:01:15 is 75 seconds.
            Assert.Equal(TimeSpan.FromSeconds(75), CType(CreateClientBinding.Invoke(New InteropUserControl(), Nothing), NetTcpBinding).OpenTimeout)
            File.WriteAllText(TimeoutsFile, "opentimeout")
            ' A line with no value must leave the open timeout at 30 seconds.
            Assert.Equal(TimeSpan.FromSeconds(30), CType(CreateClientBinding.Invoke(New InteropUserControl(), Nothing), NetTcpBinding).OpenTimeout)
        Finally
            ' Deleting the file keeps later bindings from taking these values.
            File.Delete(TimeoutsFile)
        End Try
    End Sub
End Class

Public Class RecorderTests
    <Fact>
    Public Sub CallsAreRecordedWhenTheTriggerFileExists()
        Dim Id As String = StandIn.SharedSession.Value
        Dim Control As Object = CreateObject("RenneNo.InteropUserControl")
        File.WriteAllText("C:\Temp\RecordCOMMS.txt", "")
        Try
            ' The trigger file exists only while InitServiceEndpoint runs, yet the later TransactW
            ' must be recorded too.
            Assert.StartsWith("ACKNOWLEDGED#", Control.InitServiceEndpoint(StandIn.Address(), "20"))
        Finally
            File.Delete("C:\Temp\RecordCOMMS.txt")
        End Try
        Dim Parameter1 As String = Id, Parameter2W As Byte() = {65, 66, 67}, Parameter3 As String = ""
        Assert.True(Control.TransactW(Parameter1, Parameter2W, Parameter3), Parameter3)
        Dim Recorded As String() = File.ReadAllLines("C:\Temp\COMMS\Test1.txt")
        ' Fields are joined by #_,_#: the method, a number (0, then 1), then the arguments; bytes
        ' 65, 66, 67 appear as the hex text 41-42-43 here and as ABC in the readable file.
        Assert.Equal({"InitServiceEndpoint#_,_#0#_,_#" & StandIn.Address() & "#_,_#20", "TransactW#_,_#1#_,_#41-42-43#_,_#"}, Recorded)
        Assert.Contains(File.ReadAllLines("C:\Temp\COMMS\Test1_Readable.txt"), Function(l) l.StartsWith("TransactW#_,_#") AndAlso l.EndsWith("#_,_#ABC#_,_#"))
    End Sub
End Class

Public Class CallbackTests
    <Fact>
    Public Sub ACallbackWithAnErrorTextGivesFalse()
        ' The callbacks are called directly, with no server; an error text as the last argument
        ' must leave ReturnValue False.
        Dim Started As New ClientCallbackListener(True)
        Started.ClientStartBELMEVELCallback("session", "", "ERROR - refused")
        Assert.False(Started.ReturnValue)
        Dim Transacted As New ClientCallbackListener(True)
        Transacted.ClientTransactCallback("session", New BELMEVELCompression(True).CompressString("reply"), "ERROR - refused")
        Assert.False(Transacted.ReturnValue)
    End Sub
End Class
