Imports System.ServiceModel

''' <summary>
''' Receives the one-way server callbacks, stores their arguments in public fields and signals an
''' AutoResetEvent so a thread in WaitForCallback can read them afterward.
''' </summary>
Public Class ClientCallbackListener
    Implements ISYSPROCOMMClientCallback

    ''' <summary>
    ''' Shared by all instances and keyed by Parameter1, these hold the factory and channel from the
    ''' latest ping for that key, kept open so the next ping for the same key can close them first.
    ''' </summary>
    Public Shared ChannelFac_Old As New Dictionary(Of String, DuplexChannelFactory(Of ISYSPROCOMMClient))
    Public Shared ClientChannel_Old As New Dictionary(Of String, ISYSPROCOMMClient)

    ''' <summary>
    ''' Each Set releases one WaitOne and then resets; a Set that arrives before the wait stays
    ''' pending, so the waiter still returns.
    ''' </summary>
    Dim ThreadingEventHandler As New System.Threading.AutoResetEvent(False)
    Dim UseCompression As Boolean
    ''' <summary>
    ''' Selects whether ClientTransactCallback decodes its payload into Parameter2 as text or keeps
    ''' it in Parameter2W as bytes.
    ''' </summary>
    Public UsingByteArrays As Boolean = False
    Public Parameter1 As String
    Public Parameter2 As String
    Public Parameter3 As String
    Public Parameter2W As Byte()
    Public ClientFilesAsByteArrays As List(Of Byte()) = Nothing
    Public ReturnValue As Boolean
    Public MainEndPointAddress As String
    Public ClientBinding As System.ServiceModel.Channels.Binding

    Public Sub New(ByVal UseCompression As Boolean, Optional ByVal UsingByteArrays As Boolean = False)
        Me.UseCompression = UseCompression
        Me.UsingByteArrays = UsingByteArrays
    End Sub

    Public Sub ClientStartBELMEVELCallback(Parameter1 As String, Parameter2 As String, Parameter3 As String) Implements ISYSPROCOMMClientCallback.ClientStartBELMEVELCallback
        Try

            Me.Parameter1 = Parameter1
            Me.Parameter2 = Parameter2
            Me.Parameter3 = Parameter3
            ' True only when the third argument is null or empty; computed before the ping, so a
            ' ping error later written to Parameter3 does not change it.
            ReturnValue = String.IsNullOrEmpty(Parameter3)

            ' Runs before Set, so WaitForCallback is released only after the ping attempt has
            ' finished.
            ClientPingClientCallback(Parameter1)

            ThreadingEventHandler.Set()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub ClientTransactCallback(Parameter1 As String, Parameter2 As Byte(), Parameter3 As String) Implements ISYSPROCOMMClientCallback.ClientTransactCallback

        Try
            Me.Parameter1 = Parameter1
            ' The constructor flag has no effect on decompression; the header byte in the payload
            ' decides.
            Dim WCPCompression As New RenneNo.BELMEVELCompression(UseCompression)
            If Not UsingByteArrays Then
                Me.Parameter2 = WCPCompression.UncompressString(Parameter2)
            Else
                Me.Parameter2W = WCPCompression.UncompressBytes(Parameter2)
            End If

            Me.Parameter3 = Parameter3
            ReturnValue = String.IsNullOrEmpty(Parameter3)
            ' If decompression throws, Set is skipped and the exception rethrown, so this call
            ' does not release WaitForCallback.
            ThreadingEventHandler.Set()

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Public Sub WaitForCallback()
        ThreadingEventHandler.WaitOne()
    End Sub

    ''' <summary>
    ''' Joins FileName onto BaseDir and rejects any result outside it: with base C:\app, "..\x.txt"
    ''' resolves to C:\x.txt and throws. The added trailing separator keeps C:\app2 from passing the
    ''' prefix test.
    ''' </summary>
    Private Shared Function ResolveClientPath(ByVal BaseDir As String, ByVal FileName As String) As String
        Dim BaseFull As String = IO.Path.GetFullPath(BaseDir)
        If Not BaseFull.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then BaseFull = BaseFull & IO.Path.DirectorySeparatorChar.ToString()
        Dim FullPath As String = IO.Path.GetFullPath(IO.Path.Combine(BaseFull, FileName))
        If Not FullPath.StartsWith(BaseFull, StringComparison.OrdinalIgnoreCase) Then
            Throw New UnauthorizedAccessException("The file path is outside the client directory: " & FileName)
        End If
        Return FullPath
    End Function

    Public Sub ClientWaitCopyCallback(Parameter1 As String, Parameter2 As List(Of Byte()), Parameter3 As List(Of String), Parameter4 As String) Implements ISYSPROCOMMClientCallback.ClientWaitCopyCallback
        Try
            Me.Parameter1 = Parameter1

            ' Holds the direction string, or an error message if any step fails.
            Me.Parameter3 = Parameter4

            Dim TmpFiles As String = ""
            If Parameter3 IsNot Nothing Then
                For Each itm As String In Parameter3
                    ' Each name is prefixed with a comma, so {"a", "b"} becomes ",a,b".
                    TmpFiles = TmpFiles & "," & itm
                Next
            Else
                TmpFiles = ""
            End If
            Me.Parameter2 = TmpFiles

            Dim ClientDir As String = Environment.CurrentDirectory
            Dim WCPCompression As New RenneNo.BELMEVELCompression(UseCompression)
            If Parameter4 = "ServerToClient" Then
                ' Contents and names are matched by index; a failing file records its error in
                ' Parameter3 and the loop continues with the next one.
                For i As Integer = 0 To Parameter2.Count - 1
                    Try
                        System.IO.File.WriteAllBytes(ResolveClientPath(ClientDir, Parameter3(i)), WCPCompression.UncompressBytes(Parameter2(i)))
                    Catch ex As Exception
                        Me.Parameter3 = "ERROR: " & ex.Message
                    End Try
                Next
            ElseIf Parameter4 = "ClientToServer" Then
                ' Compressed files are stored in the same order as the names in Parameter3; any
                ' read failure ends the loop through the outer handler.
                ClientFilesAsByteArrays = New List(Of Byte())
                For i As Integer = 0 To Parameter3.Count - 1
                    'Get the clients files they wanted to send...
                    Dim TmpFile = IO.File.ReadAllBytes(ResolveClientPath(ClientDir, Parameter3(i)))
                    'Compress them
                    Dim TmpFile_Compressed = WCPCompression.CompressBytes(TmpFile)
                    ClientFilesAsByteArrays.Add(TmpFile_Compressed)
                    ' The uncompressed size is passed as both original and before-compress size;
                    ' the session key has WCP replaced by WCF.
                    If LoggingPerformanceRequired Then CalculateBytes(Parameter1.Replace("WCP", "WCF"), "C2S-" & Parameter3(i), TmpFile.Length, TmpFile.Length, TmpFile_Compressed.Length)
                Next
            End If

            ThreadingEventHandler.Set()
        Catch ex As Exception
            Me.Parameter3 = "ERROR: " & ex.Message
            ' Set here too, so a waiter is released even on failure and must check Parameter3 for
            ' an "ERROR: " prefix.
            ThreadingEventHandler.Set()
        End Try
    End Sub

    ''' <summary>
    ''' Replaces any earlier channel for this key. The old channel and factory are closed when open,
    ''' aborted otherwise or when Close throws, then removed; errors in this cleanup are ignored.
    ''' </summary>
    Public Sub ClientPingClientCallback(Parameter1 As String) Implements ISYSPROCOMMClientCallback.ClientPingClientCallback
        Dim factory As DuplexChannelFactory(Of ISYSPROCOMMClient) = Nothing
        Try

            'CleanUp the CallbackTracking if it was not disposed prior
            Try
                If ClientChannel_Old IsNot Nothing Then
                    If ClientChannel_Old.ContainsKey(Parameter1) Then
                        If CType(ClientChannel_Old(Parameter1), IContextChannel).State = ServiceModel.CommunicationState.Opened Then
                            Try
                                CType(ClientChannel_Old(Parameter1), IContextChannel).Close()
                            Catch ex As Exception
                                CType(ClientChannel_Old(Parameter1), IContextChannel).Abort()
                            End Try
                        Else
                            CType(ClientChannel_Old(Parameter1), IContextChannel).Abort()
                        End If
                        ClientChannel_Old.Remove(Parameter1)
                    End If
                End If
                If ChannelFac_Old IsNot Nothing Then
                    If ChannelFac_Old.ContainsKey(Parameter1) Then
                        If ChannelFac_Old(Parameter1).State = ServiceModel.CommunicationState.Opened Then
                            Try
                                ChannelFac_Old(Parameter1).Close()
                            Catch ex As Exception
                                ChannelFac_Old(Parameter1).Abort()
                            End Try
                        Else
                            ChannelFac_Old(Parameter1).Abort()
                        End If
                        ChannelFac_Old.Remove(Parameter1)
                    End If
                End If
            Catch ex As Exception
            End Try

            Me.Parameter1 = Parameter1

            'Client Callback Testing
            Dim serverAddress2 = New EndpointAddress(New Uri(MainEndPointAddress), New System.ServiceModel.Channels.AddressHeader() {})
            ' A fresh listener handles callbacks on the new channel; it copies UseCompression,
            ' binding and address but keeps the default UsingByteArrays of False.
            Dim callback = New ClientCallbackListener(UseCompression)
            callback.ClientBinding = ClientBinding
            callback.MainEndPointAddress = MainEndPointAddress
            factory = New DuplexChannelFactory(Of ISYSPROCOMMClient)(New InstanceContext(callback), ClientBinding, serverAddress2)
            Dim Client = factory.CreateChannel()
            CType(Client, ICommunicationObject).Open()
            ' Calls on this channel fail if the server takes more than one minute to reply.
            CType(Client, IContextChannel).OperationTimeout = TimeSpan.FromMinutes(1)


            Client.PingClient(Parameter1)

            ' Registered only after PingClient succeeds; on failure the catch aborts the factory
            ' and nothing is stored for the key.
            If ChannelFac_Old Is Nothing Then ChannelFac_Old = New Dictionary(Of String, ServiceModel.DuplexChannelFactory(Of ISYSPROCOMMClient))
            If Not ChannelFac_Old.ContainsKey(Parameter1) Then
                ChannelFac_Old.Add(Parameter1, factory)
            Else
                ChannelFac_Old(Parameter1) = factory
            End If
            If ClientChannel_Old Is Nothing Then ClientChannel_Old = New Dictionary(Of String, ISYSPROCOMMClient)
            If Not ClientChannel_Old.ContainsKey(Parameter1) Then
                ClientChannel_Old.Add(Parameter1, Client)
            Else
                ClientChannel_Old(Parameter1) = Client
            End If

        Catch ex As Exception
            ' This assigns the field, since only Parameter1 is a parameter of this method.
            Parameter3 = "ERROR: " & ex.Message
            If factory IsNot Nothing Then factory.Abort()
        Finally

        End Try
    End Sub

End Class
