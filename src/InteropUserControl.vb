Imports System.Reflection
Imports System.ServiceModel
Imports System.Threading
Imports System.ServiceModel.Channels
Imports System.IO
Imports System.Net.Security

''' <summary>
''' COM clients locate this class through the ProgId and Guid below, so changing either means
''' registering again and updating callers. AutoDual exposes every public member through a dual
''' interface whose layout follows declaration order, so reordering or inserting public methods
''' changes what early-bound clients see.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
<System.Runtime.InteropServices.ProgId("RenneNo.InteropUserControl")> _
<System.Runtime.InteropServices.Guid("12484f74-6b60-4b9f-9a47-1b320dd861f9")> _
Public Class InteropUserControl
   ''' <summary>
   ''' Worker subs build every endpoint from this value, so InitServiceEndpoint (or
   ''' RetrieveCurrentSubscribers) must run first. Left empty, New Uri throws and the worker reports
   ''' the exception message through Parameter3.
   ''' </summary>
   Private MainEndPointAddress As String = String.Empty
   Private MainBinding As String = "NETTCP"

   ''' <summary>
   ''' Hand-off area between a public method and its worker thread. The public method stores the
   ''' caller's values here, the worker reads them and overwrites them with results, and the public
   ''' method copies them back after Join.
   ''' </summary>
   Private Parameter1 As String
   Private Parameter2 As String
   Private Parameter3 As String
   Private Parameter2W() As Byte

   ''' <summary>
   ''' Written by the worker subs and read by the public methods once Join has returned.
   ''' </summary>
   Private ReturnValue As Boolean

   ''' <summary>
   ''' Kept apart from the fields above because the wait loop started by WaitCopy keeps running
   ''' after WaitCopy returns. Separate fields stop it from overwriting values that Start, Stop or
   ''' Transact are handing back at the same time.
   ''' </summary>
   Private Parameter1WaitCopy As String
   Private Parameter2WaitCopy As String
   Private Parameter3WaitCopy As String
   Private Parameter2WaitCopyW() As Byte
   Private ReturnValueWaitCopy As Boolean

   ''' <summary>
   ''' Int32.MaxValue, applied to the buffer sizes and reader quotas in CreateClientBinding.
   ''' GENERAL_MAX_CONNECTIONS feeds MaxConnections.
   ''' </summary>
   Private GENERAL_MAX As Integer = Int32.MaxValue
   Private GENERAL_MAX_CONNECTIONS As Integer = 500000

   ''' <summary>
   ''' Sent with each WaitCopy request and replaced by the listener's list after every non-error
   ''' round, so it carries state from one loop round to the next. It starts as Nothing.
   ''' </summary>
   Private ClientFilesAsByteArrays As List(Of Byte()) = Nothing
   ''' <summary>
   ''' Passed to every ClientCallbackListener and BELMEVELCompression created here, so both ends of
   ''' each exchange use the same setting.
   ''' </summary>
   Private UseCompression As Boolean = True
   ''' <summary>
   ''' Loop condition of the wait loops. StartBELMEVEL sets it True, while CallServiceStop and
   ''' StopBELMEVEL clear it. It starts True, so a WaitCopy issued before any StartBELMEVEL still
   ''' loops.
   ''' </summary>
   Private AwaitingCopy As Boolean = True

   ''' <summary>
   ''' Only InitServiceEndpoint turns recording on, and only when the marker file exists. Nothing in
   ''' this class turns it off again.
   ''' </summary>
   Private Recorder As Boolean = False
   ''' <summary>
   ''' IsRecordModeFilename is only tested for existence. RecorderFileName receives every recorded
   ''' call, and RecorderFileNameReadable receives a copy with byte payloads decoded as text.
   ''' </summary>
   Private IsRecordModeFilename As String = "C:\Temp\RecordCOMMS.txt"
   Private RecorderFileName As String = "C:\Temp\COMMS\Test1.txt"
   Private RecorderFileNameReadable As String = "C:\Temp\COMMS\Test1_Readable.txt"
   ''' <summary>
   ''' Numbers each recorded line. While it is zero, the next write deletes both recorder files
   ''' first, so each instance starts fresh logs.
   ''' </summary>
   Private RecorderCounter As Integer = 0
   Private RecorderCached As List(Of String)

   ''' <summary>
   ''' Set by GetReliableSession during InitServiceEndpoint and copied into every binding by
   ''' CreateClientBinding. Bindings built before InitServiceEndpoint has run therefore use False.
   ''' </summary>
   Private ReliableSession As Boolean = False

   ''' <summary>
   ''' Reads the timeout from ServiceParamters, asks the settings endpoint whether reliable sessions
   ''' are on, then opens a one-off duplex channel and calls InitServerCommunication. It returns the
   ''' acknowledgement followed by "#" and this assembly's version, or "ERROR - " plus the exception
   ''' message. Every later call depends on the endpoint address stored here.
   ''' </summary>
   <System.Runtime.InteropServices.ComVisible(True)> _
   Public Function InitServiceEndpoint(ByVal ServiceEndpoint As String, ByVal ServiceParamters As String) As String

      ' Recording switches on for this instance and every later call on it.
      If (IO.File.Exists(IsRecordModeFilename)) Then
         Recorder = True
      End If

      Dim ReturnValue As String
      Dim InitAcknowledgement As String = String.Empty
      Dim cf As Object = Nothing
      Dim CurrentClient1 As ISYSPROCOMMClient = Nothing

      Try

         If (Recorder) Then
            WriteToFile("InitServiceEndpoint", ServiceEndpoint, ServiceParamters)
         End If

         ' Seconds. Used unless the first ServiceParamters segment parses as a number.
         Dim InitTimeOut As Double = 20

         ' ServiceParamters is ';'-separated and only its first segment is used. For example,
         ' "45;x" gives a 45 second timeout. A Nothing argument throws here, and the Catch returns
         ' "ERROR - " with that message.
         Dim ServiceInitParamters As String() = ServiceParamters.Split(CChar(";"))
         If (ServiceInitParamters.Length > 0) Then
            If (Not String.IsNullOrEmpty(ServiceInitParamters(0))) Then
               ' Double.TryParse writes 0 into InitTimeOut when the text does not parse, so a
               ' non-numeric first segment leaves a zero timeout rather than 20.
               Double.TryParse(ServiceInitParamters(0), InitTimeOut)
            End If
         End If

         ' Must come before CreateClientBinding below, because the binding copies
         ' Me.ReliableSession. GetReliableSession also stores ServiceEndpoint in
         ' MainEndPointAddress as a side effect.
         Me.ReliableSession = GetReliableSession(ServiceEndpoint, InitTimeOut)

         Dim BindingType As String = String.Empty

         ' Kept for all later worker calls, which reconnect to this address for every operation.
         Me.MainEndPointAddress = ServiceEndpoint
         If (Not String.IsNullOrEmpty(BindingType)) Then
            Me.MainBinding = BindingType
         End If

         Dim ClientBinding1 As NetTcpBinding = Me.CreateClientBinding()
         Dim ClientEndpoint1 As New System.ServiceModel.EndpointAddress(New Uri(MainEndPointAddress), New System.ServiceModel.Channels.AddressHeader() {})

         ' The listener is passed directly as the callback object here, whereas the worker subs
         ' wrap it in an InstanceContext. DuplexChannelFactory accepts either form.
         cf = New DuplexChannelFactory(Of ISYSPROCOMMClient)(New ClientCallbackListener(Me.UseCompression, False), ClientBinding1, ClientEndpoint1)

         CurrentClient1 = cf.CreateChannel()

         Try
            ' Any open failure is replaced with the fixed message "openfailed", so the caller
            ' receives "ERROR - openfailed" instead of the transport's own text.
            CType(CurrentClient1, IContextChannel).Open()
         Catch ex As Exception
            Throw New ArgumentException("openfailed")
         End Try

         ' Set after Open, so it limits only the InitServerCommunication call. Opening is bounded
         ' by the binding's OpenTimeout.
         CType(CurrentClient1, IContextChannel).OperationTimeout = System.TimeSpan.FromSeconds(InitTimeOut)
         InitAcknowledgement = CurrentClient1.InitServerCommunication()

         ' For example, an acknowledgement "OK" is returned as "OK#" followed by the four dotted
         ' parts of this assembly's version.
         ReturnValue = InitAcknowledgement & "#" & Assembly.GetExecutingAssembly.GetName.Version.ToString

      Catch ex As Exception
         ' Failures are reported in the return string rather than thrown to the COM caller.
         ' Callers test for the "ERROR - " prefix.
         ReturnValue = "ERROR - " & ex.Message
      Finally
         ' Teardown: an opened channel is closed gracefully, with Abort as the fallback if Close
         ' throws, and a channel in any other state is aborted. The outer Try discards cleanup
         ' errors, so the result already computed is what gets returned.
         Try
            If (CurrentClient1 IsNot Nothing) Then
               If (CType(CurrentClient1, IContextChannel).State = CommunicationState.Opened) Then
                  Try
                     CType(CurrentClient1, IContextChannel).Close()
                  Catch ex As Exception
                     CType(CurrentClient1, IContextChannel).Abort()
                  End Try
               Else
                  CType(CurrentClient1, IContextChannel).Abort()
               End If

               CurrentClient1 = Nothing
            End If

            ' cf is declared Object, so State, Close and Abort are resolved late-bound at run
            ' time.
            If (cf IsNot Nothing) Then
               If (cf.State = CommunicationState.Opened) Then
                  Try
                     cf.Close()
                  Catch ex As Exception
                     cf.Abort()
                  End Try
               Else
                  cf.Abort()
               End If

               cf = Nothing
            End If
         Catch ex As Exception

         End Try
      End Try

      Return ReturnValue

   End Function

   <System.Runtime.InteropServices.ComVisible(True)> _
   Public Function RetrieveCurrentSubscribers(ByVal ServiceEndpoint As String, ByVal ServiceParamters As String) As String

      Dim ReturnValue As String
      Dim Subscribers As String = String.Empty
      Dim cf As Object = Nothing
      Dim CurrentClient1 As ISYSPROCOMMClient = Nothing

      Try

         If (Recorder) Then
            WriteToFile("RetrieveCurrentSubscribers", ServiceEndpoint, ServiceParamters)
         End If

         ' Fixed at 20 seconds here. ServiceParamters does not change it in this method.
         Dim InitTimeOut As Double = 20

         Dim ClientBindingString As String = String.Empty

         Me.MainEndPointAddress = ServiceEndpoint
         If (Not String.IsNullOrEmpty(ClientBindingString)) Then
            Me.MainBinding = ClientBindingString
         End If

         Dim ClientBinding1 As NetTcpBinding = Me.CreateClientBinding()
         Dim ClientEndpoint1 As New System.ServiceModel.EndpointAddress(New Uri(MainEndPointAddress), New System.ServiceModel.Channels.AddressHeader() {})

         cf = New DuplexChannelFactory(Of ISYSPROCOMMClient)(New ClientCallbackListener(Me.UseCompression, False), ClientBinding1, ClientEndpoint1)

         CurrentClient1 = cf.CreateChannel()
         Try
            CType(CurrentClient1, IContextChannel).Open()
         Catch ex As Exception
            Throw New ArgumentException("openfailed")
         End Try

         CType(CurrentClient1, IContextChannel).OperationTimeout = System.TimeSpan.FromSeconds(InitTimeOut)
         ' The subscriber text is returned unchanged. Errors come back as "ERROR - " plus the
         ' message, as in InitServiceEndpoint.
         Subscribers = CurrentClient1.RetrieveCurrentSubscribers()

         ReturnValue = Subscribers

      Catch ex As Exception
         ReturnValue = "ERROR - " & ex.Message
      Finally
         Try
            If (CurrentClient1 IsNot Nothing) Then
               If (CType(CurrentClient1, IContextChannel).State = CommunicationState.Opened) Then
                  Try
                     CType(CurrentClient1, IContextChannel).Close()
                  Catch ex As Exception
                     CType(CurrentClient1, IContextChannel).Abort()
                  End Try
               Else
                  CType(CurrentClient1, IContextChannel).Abort()
               End If

               CurrentClient1 = Nothing
            End If

            If (cf IsNot Nothing) Then
               If (cf.State = CommunicationState.Opened) Then
                  Try
                     cf.Close()
                  Catch ex As Exception
                     cf.Abort()
                  End Try
               Else
                  cf.Abort()
               End If

               cf = Nothing
            End If
         Catch ex As Exception

         End Try
      End Try

      Return ReturnValue

   End Function

   ''' <summary>
   ''' Sets AwaitingCopy so that wait loops run, tags Parameter1 with the assembly version, then
   ''' runs CallServiceStartup on a new thread. The caller still blocks until that thread finishes,
   ''' and the results come back through the ByRef arguments.
   ''' </summary>
   <System.Runtime.InteropServices.ComVisible(True)> _
   Public Function StartBELMEVEL(ByRef Parameter1 As String, ByRef Parameter2 As String, ByRef Parameter3 As String) As Boolean
      Try
         AwaitingCopy = True

         ' A Parameter1 of "S" is sent as "S#" followed by the version, and the worker's result
         ' replaces it afterwards.
         Me.Parameter1 = Parameter1 & "#" & Assembly.GetExecutingAssembly.GetName.Version.ToString
         Me.Parameter2 = Parameter2
         Me.Parameter3 = Parameter3

         If (Recorder) Then
            WriteToFile("StartBELMEVEL", Me.Parameter2, Me.Parameter3)
         End If

         ' Join guarantees that the worker has written all fields before they are copied back to
         ' the caller.
         Dim t As New Thread(AddressOf CallServiceStartup)
         t.Start()
         t.Join()

         Parameter1 = Me.Parameter1
         Parameter2 = Me.Parameter2
         Parameter3 = Me.Parameter3

         Return ReturnValue

      Catch ex As Exception
         ' Exceptions thrown here, outside the worker, are reported the same way the worker
         ' reports its own: the message goes in Parameter3 and the method returns False.
         Parameter3 = ex.Message
         Return False
      End Try

   End Function

   <System.Runtime.InteropServices.ComVisible(True)> _
   Public Function StopBELMEVEL(ByRef Parameter1 As String, ByRef Parameter2 As String, ByRef Parameter3 As String) As Boolean
      Try

         Me.Parameter1 = Parameter1
         Me.Parameter2 = Parameter2
         Me.Parameter3 = Parameter3

         If (Recorder) Then
            WriteToFile("StopBELMEVEL", Me.Parameter2, Me.Parameter3)
         End If

         Dim t As New Thread(AddressOf CallServiceStop)
         t.Start()
         t.Join()

         Parameter1 = Me.Parameter1
         Parameter2 = Me.Parameter2
         Parameter3 = Me.Parameter3

         'Intended to allow collaboration for operations that might be comming from different threads from the COM interface. This 
         'change was necessary for Linux support.
         AwaitingCopy = False

         Return ReturnValue

      Catch ex As Exception
         Parameter3 = ex.Message
         Return False
      End Try

   End Function

   <System.Runtime.InteropServices.ComVisible(True)> _
   Public Function Transact(ByRef Parameter1 As String, ByRef Parameter2 As String, ByRef Parameter3 As String) As Boolean
      Try
         Me.Parameter1 = Parameter1
         Me.Parameter2 = Parameter2
         Me.Parameter3 = Parameter3

         Dim t As New Thread(AddressOf CallServiceTransact)
         t.Start()
         t.Join()

         Parameter1 = Me.Parameter1
         Parameter2 = Me.Parameter2
         Parameter3 = Me.Parameter3

         Return ReturnValue

      Catch ex As Exception
         Parameter3 = ex.Message
         Return False
      End Try

   End Function

   <System.Runtime.InteropServices.ComVisible(True)> _
   Public Function TransactW(ByRef Parameter1W As String, ByRef Parameter2W() As Byte, ByRef Parameter3W As String) As Boolean
      Try
         Parameter1 = Parameter1W
         Me.Parameter2W = Parameter2W
         Parameter3 = Parameter3W

         If (Recorder) Then
            WriteToFile("TransactW", Me.Parameter2W, Parameter3)
         End If

         Dim t As New Thread(AddressOf CallServiceTransactW)
         t.Start()
         t.Join()

         Parameter1W = Parameter1
         Parameter2W = Me.Parameter2W
         Parameter3W = Parameter3

         ' A Parameter3W containing "ERROR - syservermissing" forces a False result, even when the
         ' worker set ReturnValue to True.
         If (Parameter3W.Contains("ERROR - syservermissing")) Then
            Return False
         Else
            Return ReturnValue
         End If


      Catch ex As Exception
         Parameter3W = ex.Message
         Return False
      End Try
   End Function

   <System.Runtime.InteropServices.ComVisible(True)> _
   Public Function WaitCopy(ByRef Parameter1 As String, ByRef Parameter2 As String, ByRef Parameter3 As String) As Boolean
      Try
         Parameter1WaitCopy = Parameter1
         Parameter2WaitCopy = Parameter2
         Parameter3WaitCopy = Parameter3

         If (Recorder) Then
            WriteToFile("WaitCopy", Parameter2, Parameter3)
         End If

         Dim t As New Thread(AddressOf CallWaitCopy)
         t.Start()

         Parameter1 = Parameter1WaitCopy
         Parameter2 = Parameter2WaitCopy
         Parameter3 = Parameter3WaitCopy

         Return True

      Catch ex As Exception
         Parameter3 = ex.Message
         Return False
      End Try
   End Function

   <System.Runtime.InteropServices.ComVisible(True)> _
   Public Function WaitCopyW(ByRef Parameter1 As String, ByRef Parameter2W() As Byte, ByRef Parameter3 As String) As Boolean
      Try
         Parameter1WaitCopy = Parameter1
         Parameter2WaitCopyW = Parameter2W
         Parameter3WaitCopy = Parameter3

         If (Recorder) Then
            WriteToFile("WaitCopyW", Parameter2W, Parameter3)
         End If

         Dim t As New Thread(AddressOf CallWaitCopyW)
         t.Start()

         Parameter1 = Parameter1WaitCopy
         Parameter2W = Parameter2WaitCopyW
         Parameter3 = Parameter3WaitCopy

         Return True

      Catch ex As Exception
         Parameter3 = ex.Message
         Return False
      End Try
   End Function

   ''' <summary>
   ''' Worker for StartBELMEVEL. It builds a fresh factory and channel whose InstanceContext
   ''' receives the server's callback. An empty reply from StartBELMEVEL means the request was
   ''' accepted, so it waits for the callback and takes the results from the listener. A non-empty
   ''' reply is treated as error text.
   ''' </summary>
   Private Sub CallServiceStartup()
      Dim CurrentDuplexFactory1 As System.ServiceModel.DuplexChannelFactory(Of ISYSPROCOMMClient) = Nothing
      Dim CurrentClient1 As ISYSPROCOMMClient = Nothing

      Try

         Dim CurrentInstanceContext1 As New ClientCallbackListener(UseCompression, False)
         Dim ClientEndpoint1 As New System.ServiceModel.EndpointAddress(New Uri(Me.MainEndPointAddress), New System.ServiceModel.Channels.AddressHeader() {})
         Dim ClientBinding1 As NetTcpBinding = Me.CreateClientBinding()

         CurrentDuplexFactory1 = New DuplexChannelFactory(Of ISYSPROCOMMClient)(New InstanceContext(CurrentInstanceContext1), ClientBinding1, ClientEndpoint1)
         CurrentClient1 = CurrentDuplexFactory1.CreateChannel()

         Try
            CType(CurrentClient1, IContextChannel).Open()
         Catch ex As Exception
            Throw New ArgumentException("ERROR - openfailed")
         End Try
         ' Each service call may run for up to 10 hours before timing out.
         CType(CurrentClient1, IContextChannel).OperationTimeout = System.TimeSpan.FromHours(10)

         ' The listener receives the same binding and address that this channel uses.
         CurrentInstanceContext1.ClientBinding = ClientBinding1
         CurrentInstanceContext1.MainEndPointAddress = Me.MainEndPointAddress

         Dim Result1 As String = CurrentClient1.StartBELMEVEL(Me.Parameter1, Me.Parameter2, Me.Parameter3)

         If (String.IsNullOrEmpty(Result1)) Then
            ' Blocks until the server's callback has filled the listener's parameters and
            ' ReturnValue.
            CurrentInstanceContext1.WaitForCallback()
            Me.Parameter1 = CurrentInstanceContext1.Parameter1
            Me.Parameter2 = CurrentInstanceContext1.Parameter2
            Me.Parameter3 = CurrentInstanceContext1.Parameter3
            Me.ReturnValue = CurrentInstanceContext1.ReturnValue
         Else
            ' A non-empty reply becomes Parameter3, and Parameter1 and Parameter2 keep the values
            ' that were sent.
            Me.Parameter3 = Result1
            Me.ReturnValue = False
         End If

      Catch ex As Exception
         ' On any failure, including the "ERROR - openfailed" raised above, both data parameters
         ' are cleared and the message goes to Parameter3.
         Me.Parameter1 = Nothing
         Me.Parameter2 = Nothing
         Me.Parameter3 = ex.Message
         Me.ReturnValue = False
      Finally
         Try

            If (CurrentClient1 IsNot Nothing) Then
               If (CType(CurrentClient1, IContextChannel).State = CommunicationState.Opened) Then
                  Try
                     CType(CurrentClient1, IContextChannel).Close()
                  Catch ex As Exception
                     CType(CurrentClient1, IContextChannel).Abort()
                  End Try
               Else
                  CType(CurrentClient1, IContextChannel).Abort()
               End If

               CurrentClient1 = Nothing
            End If

            If (CurrentDuplexFactory1 IsNot Nothing) Then
               If (CurrentDuplexFactory1.State = CommunicationState.Opened) Then
                  Try
                     CurrentDuplexFactory1.Close()
                  Catch ex As Exception
                     CurrentDuplexFactory1.Abort()
                  End Try
               Else
                  CurrentDuplexFactory1.Abort()
               End If

               CurrentDuplexFactory1 = Nothing
            End If

         Catch ex As Exception
         End Try
      End Try
   End Sub

   ''' <summary>
   ''' Worker for Transact. Parameter2 is compressed into bytes before sending. A True reply from
   ''' Transact means a callback will follow, and its values become the results. A False reply sets
   ''' ReturnValue False and leaves the parameters as they were sent.
   ''' </summary>
   Private Sub CallServiceTransact()
      Dim CurrentDuplexFactory1 As System.ServiceModel.DuplexChannelFactory(Of ISYSPROCOMMClient) = Nothing
      Dim CurrentClient1 As ISYSPROCOMMClient = Nothing

      Try
         Dim CurrentInstanceContext1 As New ClientCallbackListener(UseCompression, False)
         Dim ClientEndpoint1 As New System.ServiceModel.EndpointAddress(New Uri(Me.MainEndPointAddress), New System.ServiceModel.Channels.AddressHeader() {})
         Dim ClientBinding1 As NetTcpBinding = Me.CreateClientBinding()
         ' Overrides the 10 second ReceiveTimeout from CreateClientBinding, so the session is not
         ' closed as idle while waiting for the callback.
         ClientBinding1.ReceiveTimeout = System.TimeSpan.FromDays(2)
         If ClientBinding1.ReliableSession IsNot Nothing Then ClientBinding1.ReliableSession.InactivityTimeout = System.TimeSpan.FromHours(10)

         CurrentDuplexFactory1 = New DuplexChannelFactory(Of ISYSPROCOMMClient)(New InstanceContext(CurrentInstanceContext1), ClientBinding1, ClientEndpoint1)
         CurrentClient1 = CurrentDuplexFactory1.CreateChannel()

         Try
            CType(CurrentClient1, IContextChannel).Open()
         Catch ex As Exception
            Throw New ArgumentException("ERROR - openfailed")
         End Try
         CType(CurrentClient1, IContextChannel).OperationTimeout = System.TimeSpan.FromHours(10)

         Dim Compress As New BELMEVELCompression(UseCompression)
         Dim Parameter2Bytes() As Byte = Compress.CompressString(Parameter2)

         ' A Parameter3 such as "optl=x;name;10;20" splits into four parts, and parts 1 to 3 feed
         ' Helper.CalculateBytes along with the compressed length. Fewer parts, or non-numeric
         ' values in parts 2 and 3, throw, and the Catch reports that message.
         If (Parameter3.StartsWith("optl=")) Then
            Helper.LoggingPerformanceRequired = True
            Dim parameter3bits() As String = Parameter3.Split(CChar(";"))
            Helper.CalculateBytes(Parameter1, parameter3bits(1), Integer.Parse(parameter3bits(2).Trim()), Integer.Parse(parameter3bits(3).Trim()), Parameter2Bytes.Length)
         End If

         If (CurrentClient1.Transact(Me.Parameter1, Parameter2Bytes, Me.Parameter3)) Then
            CurrentInstanceContext1.WaitForCallback()
            Me.Parameter1 = CurrentInstanceContext1.Parameter1
            Me.Parameter2 = CurrentInstanceContext1.Parameter2
            Me.Parameter3 = CurrentInstanceContext1.Parameter3
            Me.ReturnValue = CurrentInstanceContext1.ReturnValue
         Else
            Me.ReturnValue = False
         End If

      Catch ex As Exception
         Me.Parameter1 = Nothing
         Me.Parameter2 = Nothing
         Me.Parameter3 = ex.Message
         Me.ReturnValue = False
      Finally
         Try

            If (CurrentClient1 IsNot Nothing) Then
               If (CType(CurrentClient1, IContextChannel).State = CommunicationState.Opened) Then
                  Try
                     CType(CurrentClient1, IContextChannel).Close()
                  Catch ex As Exception
                     CType(CurrentClient1, IContextChannel).Abort()
                  End Try
               Else
                  CType(CurrentClient1, IContextChannel).Abort()
               End If

               CurrentClient1 = Nothing
            End If

            If (CurrentDuplexFactory1 IsNot Nothing) Then
               If (CurrentDuplexFactory1.State = CommunicationState.Opened) Then
                  Try
                     CurrentDuplexFactory1.Close()
                  Catch ex As Exception
                     CurrentDuplexFactory1.Abort()
                  End Try
               Else
                  CurrentDuplexFactory1.Abort()
               End If

               CurrentDuplexFactory1 = Nothing
            End If

         Catch ex As Exception
         End Try
      End Try

   End Sub

   ''' <summary>
   ''' Byte-array counterpart of CallServiceTransact. The listener is created with True as its
   ''' second argument, the payload goes through CompressBytes, and the result bytes are read from
   ''' the listener's Parameter2W.
   ''' </summary>
   Private Sub CallServiceTransactW()
      Dim CurrentDuplexFactory1 As System.ServiceModel.DuplexChannelFactory(Of ISYSPROCOMMClient) = Nothing
      Dim CurrentClient1 As ISYSPROCOMMClient = Nothing

      Try

         Dim CurrentInstanceContext1 As New ClientCallbackListener(UseCompression, True)
         Dim ClientEndpoint1 As New System.ServiceModel.EndpointAddress(New Uri(Me.MainEndPointAddress), New System.ServiceModel.Channels.AddressHeader() {})
         Dim ClientBinding1 As NetTcpBinding = Me.CreateClientBinding()
         ClientBinding1.ReceiveTimeout = System.TimeSpan.FromDays(2)
         If ClientBinding1.ReliableSession IsNot Nothing Then ClientBinding1.ReliableSession.InactivityTimeout = System.TimeSpan.FromHours(10)

         CurrentDuplexFactory1 = New DuplexChannelFactory(Of ISYSPROCOMMClient)(New InstanceContext(CurrentInstanceContext1), ClientBinding1, ClientEndpoint1)
         CurrentClient1 = CurrentDuplexFactory1.CreateChannel()
         Try
            CType(CurrentClient1, IContextChannel).Open()
         Catch ex As Exception
            Throw New ArgumentException("ERROR - openfailed")
         End Try
         CType(CurrentClient1, IContextChannel).OperationTimeout = System.TimeSpan.FromHours(10)

         Dim Compress As New BELMEVELCompression(UseCompression)
         Dim Parameter2WBytes() As Byte = Compress.CompressBytes(Parameter2W)

         If (Parameter3.StartsWith("optl=")) Then
            Helper.LoggingPerformanceRequired = True
            Dim parameter3bits() As String = Parameter3.Split(CChar(";"))
            Helper.CalculateBytes(Parameter1, parameter3bits(1), Integer.Parse(parameter3bits(2).Trim()), Integer.Parse(parameter3bits(3).Trim()), Parameter2WBytes.Length)
         End If

         If (CurrentClient1.Transact(Parameter1, Parameter2WBytes, Parameter3)) Then
            CurrentInstanceContext1.WaitForCallback()
            Me.Parameter1 = CurrentInstanceContext1.Parameter1
            Me.Parameter2W = CurrentInstanceContext1.Parameter2W
            Me.Parameter3 = CurrentInstanceContext1.Parameter3
            ReturnValue = CurrentInstanceContext1.ReturnValue
         Else
            ReturnValue = False
         End If

      Catch ex As Exception
         ' Clears the byte payload on failure, matching how the string workers clear Parameter2.
         Parameter1 = Nothing
         Parameter2W = Nothing
         Parameter3 = ex.Message
         ReturnValue = False
      Finally
         Try
            If (CurrentClient1 IsNot Nothing) Then
               If (CType(CurrentClient1, IContextChannel).State = CommunicationState.Opened) Then
                  Try
                     CType(CurrentClient1, IContextChannel).Close()
                  Catch ex As Exception
                     CType(CurrentClient1, IContextChannel).Abort()
                  End Try
               Else
                  CType(CurrentClient1, IContextChannel).Abort()
               End If

               CurrentClient1 = Nothing
            End If

            If (CurrentDuplexFactory1 IsNot Nothing) Then
               If (CurrentDuplexFactory1.State = CommunicationState.Opened) Then
                  Try
                     CurrentDuplexFactory1.Close()
                  Catch ex As Exception
                     CurrentDuplexFactory1.Abort()
                  End Try
               Else
                  CurrentDuplexFactory1.Abort()
               End If

               CurrentDuplexFactory1 = Nothing
            End If

         Catch ex As Exception

         End Try
      End Try

   End Sub

   ''' <summary>
   ''' Worker for StopBELMEVEL. It makes one synchronous stop call and, unlike the other workers,
   ''' does not wait for a callback. The listener's parameters are read straight after the call
   ''' returns. The Finally block also closes and removes channels that ClientCallbackListener keeps
   ''' per session.
   ''' </summary>
   Private Sub CallServiceStop()
      Dim CurrentDuplexFactory1 As System.ServiceModel.DuplexChannelFactory(Of ISYSPROCOMMClient) = Nothing
      Dim CurrentClient1 As ISYSPROCOMMClient = Nothing

      Dim SessionID As String = String.Empty

      Try

         Dim CurrentInstanceContext1 As New ClientCallbackListener(UseCompression, False)
         Dim ClientEndpoint1 As New System.ServiceModel.EndpointAddress(New Uri(Me.MainEndPointAddress), New System.ServiceModel.Channels.AddressHeader() {})
         Dim ClientBinding1 As NetTcpBinding = Me.CreateClientBinding()

         CurrentDuplexFactory1 = New DuplexChannelFactory(Of ISYSPROCOMMClient)(New InstanceContext(CurrentInstanceContext1), ClientBinding1, ClientEndpoint1)
         CurrentClient1 = CurrentDuplexFactory1.CreateChannel()

         Try
            CType(CurrentClient1, IContextChannel).Open()
         Catch ex As Exception
            Throw New ArgumentException("ERROR - openfailed")
         End Try
         CType(CurrentClient1, IContextChannel).OperationTimeout = System.TimeSpan.FromHours(10)

         Dim Compress As New BELMEVELCompression(UseCompression)

         'Change for Linux support
         Me.AwaitingCopy = False

         ' The Boolean reply from the service becomes ReturnValue as it is, and the payload is
         ' compressed the same way as in Transact.
         Dim Stopped As Boolean = CurrentClient1.StopBELMEVEL(Me.Parameter1, Compress.CompressString(Me.Parameter2), Me.Parameter3)

         ' Captured before Parameter1 is overwritten with the listener's value, because the
         ' Finally block looks up the per-session entries by the session id that was sent.
         SessionID = Me.Parameter1

         Me.Parameter1 = CurrentInstanceContext1.Parameter1
         Me.Parameter2 = CurrentInstanceContext1.Parameter2
         Me.Parameter3 = CurrentInstanceContext1.Parameter3
         Me.ReturnValue = Stopped

      Catch ex As Exception
         Me.Parameter1 = Nothing
         Me.Parameter2 = Nothing
         Me.Parameter3 = ex.Message
         Me.ReturnValue = False
      Finally
         Try
            If (CurrentClient1 IsNot Nothing) Then
               If (CType(CurrentClient1, IContextChannel).State = CommunicationState.Opened) Then
                  Try
                     CType(CurrentClient1, IContextChannel).Close()
                  Catch ex As Exception
                     CType(CurrentClient1, IContextChannel).Abort()
                  End Try
               Else
                  CType(CurrentClient1, IContextChannel).Abort()
               End If

               CurrentClient1 = Nothing
            End If

            If (CurrentDuplexFactory1 IsNot Nothing) Then
               If (CurrentDuplexFactory1.State = CommunicationState.Opened) Then
                  Try
                     CurrentDuplexFactory1.Close()
                  Catch ex As Exception
                     CurrentDuplexFactory1.Abort()
                  End Try
               Else
                  CurrentDuplexFactory1.Abort()
               End If

               CurrentDuplexFactory1 = Nothing
            End If

            ' ClientChannel_Old and ChannelFac_Old are shared dictionaries on
            ' ClientCallbackListener. The entry for this session is closed, or aborted if it is
            ' not open or Close fails, and then removed so it is not reused.
            If (ClientCallbackListener.ClientChannel_Old IsNot Nothing) Then
               If (ClientCallbackListener.ClientChannel_Old.ContainsKey(SessionID)) Then
                  If (CType(ClientCallbackListener.ClientChannel_Old(SessionID), IContextChannel).State = CommunicationState.Opened) Then
                     Try
                        CType(ClientCallbackListener.ClientChannel_Old(SessionID), IContextChannel).Close()
                     Catch ex As Exception
                        CType(ClientCallbackListener.ClientChannel_Old(SessionID), IContextChannel).Abort()
                     End Try
                  Else

                     CType(ClientCallbackListener.ClientChannel_Old(SessionID), IContextChannel).Abort()
                  End If
                  ClientCallbackListener.ClientChannel_Old.Remove(SessionID)

               End If

            End If

            If (ClientCallbackListener.ChannelFac_Old IsNot Nothing) Then
               If (ClientCallbackListener.ChannelFac_Old.ContainsKey(SessionID)) Then
                  If (ClientCallbackListener.ChannelFac_Old(SessionID).State = CommunicationState.Opened) Then
                     Try
                        ClientCallbackListener.ChannelFac_Old(SessionID).Close()
                     Catch ex As Exception
                        ClientCallbackListener.ChannelFac_Old(SessionID).Abort()
                     End Try
                  Else

                     ClientCallbackListener.ChannelFac_Old(SessionID).Abort()
                  End If
                  ClientCallbackListener.ChannelFac_Old.Remove(SessionID)

               End If

            End If

         Catch ex As Exception
         End Try
      End Try
   End Sub

   ''' <summary>
   ''' Repeats one wait round per iteration. Each completed round, whether it succeeded or got an
   ''' ERROR reply, leaves ReturnValueWaitCopy True. Only a round that throws sets it False, so the
   ''' loop ends when AwaitingCopy is cleared or a round fails. AwaitingCopy is checked only between
   ''' rounds, so a round already waiting for its callback runs to completion.
   ''' </summary>
   Private Sub CallWaitCopy()
      Try
         ReturnValueWaitCopy = True
         While (AwaitingCopy And ReturnValueWaitCopy)
            CallWaitCopyStart()
         End While
      Catch ex As Exception
         Me.Parameter1WaitCopy = Nothing
         Me.Parameter2WaitCopy = Nothing
         Me.Parameter3WaitCopy = ex.Message
         ReturnValueWaitCopy = False
      Finally

      End Try
   End Sub

   ''' <summary>
   ''' Same loop as CallWaitCopy, driving the byte-array round instead.
   ''' </summary>
   Private Sub CallWaitCopyW()
      Try
         ReturnValueWaitCopy = True
         While (AwaitingCopy And ReturnValueWaitCopy)
            CallWaitCopyStartW()
         End While
      Catch ex As Exception
         Me.Parameter1WaitCopy = Nothing
         Me.Parameter2WaitCopyW = Nothing
         Me.Parameter3WaitCopy = ex.Message
         ReturnValueWaitCopy = False
      Finally

      End Try
   End Sub

   ''' <summary>
   ''' One wait round on a fresh channel. It sends the session id, the current file list and
   ''' Parameter3, then blocks until the callback arrives. An ERROR reply keeps the loop alive but
   ''' leaves the file list unchanged. Any other reply replaces the list and the parameters.
   ''' </summary>
   Private Sub CallWaitCopyStart()
      Dim CurrentDuplexFactory1 As System.ServiceModel.DuplexChannelFactory(Of ISYSPROCOMMClient) = Nothing
      Dim CurrentClient1 As ISYSPROCOMMClient = Nothing
      Try
         Dim CurrentInstanceContext1 As New ClientCallbackListener(UseCompression, False)
         Dim ClientEndpoint1 As New System.ServiceModel.EndpointAddress(New Uri(Me.MainEndPointAddress), New System.ServiceModel.Channels.AddressHeader() {})
         Dim ClientBinding1 As NetTcpBinding = Me.CreateClientBinding()
         ClientBinding1.ReceiveTimeout = System.TimeSpan.FromDays(2)
         If ClientBinding1.ReliableSession IsNot Nothing Then ClientBinding1.ReliableSession.InactivityTimeout = System.TimeSpan.FromHours(10)

         CurrentDuplexFactory1 = New DuplexChannelFactory(Of ISYSPROCOMMClient)(New InstanceContext(CurrentInstanceContext1), ClientBinding1, ClientEndpoint1)
         CurrentClient1 = CurrentDuplexFactory1.CreateChannel()

         Try
            CType(CurrentClient1, IContextChannel).Open()
         Catch ex As Exception
            Throw New ArgumentException("ERROR - openfailed")
         End Try
         CType(CurrentClient1, IContextChannel).OperationTimeout = System.TimeSpan.FromHours(10)

         Me.Parameter2WaitCopy = String.Empty
         CurrentClient1.WaitCopy(Me.Parameter1WaitCopy, Me.ClientFilesAsByteArrays, Nothing, Me.Parameter3WaitCopy)
         CurrentInstanceContext1.WaitForCallback()

         ' An ERROR reply still sets ReturnValueWaitCopy True, so errors reported by the server do
         ' not stop the loop.
         If (CurrentInstanceContext1.Parameter3.StartsWith("ERROR")) Then
            Me.Parameter1WaitCopy = CurrentInstanceContext1.Parameter1
            Me.Parameter2WaitCopy = Nothing
            Me.Parameter3WaitCopy = CurrentInstanceContext1.Parameter3
            Me.ReturnValueWaitCopy = True
         Else
            Me.ClientFilesAsByteArrays = CurrentInstanceContext1.ClientFilesAsByteArrays
            Me.Parameter1WaitCopy = CurrentInstanceContext1.Parameter1
            Me.Parameter2WaitCopy = CurrentInstanceContext1.Parameter2
            Me.Parameter3WaitCopy = CurrentInstanceContext1.Parameter3
            Me.ReturnValueWaitCopy = True
         End If

         ' The match ignores case, so "keepAlive" counts. A keep-alive reply is answered with a
         ' ping through a separate listener that has its own fresh binding, and the loop then
         ' starts its next round. After an ERROR reply, Parameter2WaitCopy is Nothing, so no ping
         ' is sent.
         If (Not String.IsNullOrEmpty(Parameter2WaitCopy)) Then
            If (Parameter2WaitCopy.ToUpper.Contains("KEEPALIVE")) Then
               Dim KeepAliveCallbackClient As New ClientCallbackListener(UseCompression, False)
               KeepAliveCallbackClient.MainEndPointAddress = Me.MainEndPointAddress
               KeepAliveCallbackClient.ClientBinding = Me.CreateClientBinding()
               KeepAliveCallbackClient.ClientPingClientCallback(Me.Parameter1WaitCopy)

            End If

         End If

      Catch ex As Exception
         Me.Parameter1WaitCopy = Nothing
         Me.Parameter2WaitCopy = Nothing
         Me.Parameter3WaitCopy = ex.Message
         Me.ReturnValueWaitCopy = False
      Finally
         Try
            If (CurrentClient1 IsNot Nothing) Then
               If (CType(CurrentClient1, IContextChannel).State = CommunicationState.Opened) Then
                  Try
                     CType(CurrentClient1, IContextChannel).Close()
                  Catch ex As Exception
                     CType(CurrentClient1, IContextChannel).Abort()
                  End Try
               Else
                  CType(CurrentClient1, IContextChannel).Abort()
               End If

               CurrentClient1 = Nothing
            End If

            If (CurrentDuplexFactory1 IsNot Nothing) Then
               If (CurrentDuplexFactory1.State = CommunicationState.Opened) Then
                  Try
                     CurrentDuplexFactory1.Close()
                  Catch ex As Exception
                     CurrentDuplexFactory1.Abort()
                  End Try
               Else
                  CurrentDuplexFactory1.Abort()
               End If

               CurrentDuplexFactory1 = Nothing
            End If

         Catch ex As Exception
         End Try
      End Try
   End Sub

   ''' <summary>
   ''' Byte-array wait round. It uses the same request and error handling as CallWaitCopyStart, but
   ''' takes the result from the listener's Parameter2W and has no keep-alive check.
   ''' </summary>
   Private Sub CallWaitCopyStartW()
      Dim CurrentDuplexFactory1 As System.ServiceModel.DuplexChannelFactory(Of ISYSPROCOMMClient) = Nothing
      Dim CurrentClient1 As ISYSPROCOMMClient = Nothing

      Try

         Dim CurrentInstanceContext1 As New ClientCallbackListener(UseCompression, True)
         Dim ClientEndpoint1 As New System.ServiceModel.EndpointAddress(New Uri(Me.MainEndPointAddress), New System.ServiceModel.Channels.AddressHeader() {})
         Dim ClientBinding1 As NetTcpBinding = Me.CreateClientBinding()
         ClientBinding1.ReceiveTimeout = System.TimeSpan.FromDays(2)
         If ClientBinding1.ReliableSession IsNot Nothing Then ClientBinding1.ReliableSession.InactivityTimeout = System.TimeSpan.FromHours(10)

         CurrentDuplexFactory1 = New DuplexChannelFactory(Of ISYSPROCOMMClient)(New InstanceContext(CurrentInstanceContext1), ClientBinding1, ClientEndpoint1)
         CurrentClient1 = CurrentDuplexFactory1.CreateChannel()
         Try
            CType(CurrentClient1, IContextChannel).Open()
         Catch ex As Exception
            Throw New ArgumentException("ERROR - openfailed")
         End Try
         CType(CurrentClient1, IContextChannel).OperationTimeout = System.TimeSpan.FromHours(10)

         Me.Parameter2WaitCopyW = Nothing
         CurrentClient1.WaitCopy(Me.Parameter1WaitCopy, Me.ClientFilesAsByteArrays, Nothing, Me.Parameter3WaitCopy)
         CurrentInstanceContext1.WaitForCallback()

         If (CurrentInstanceContext1.Parameter3.StartsWith("ERROR")) Then
            Me.Parameter1WaitCopy = CurrentInstanceContext1.Parameter1
            Me.Parameter2WaitCopyW = Nothing
            Me.Parameter3WaitCopy = CurrentInstanceContext1.Parameter3
            Me.ReturnValueWaitCopy = True
         Else
            Me.ClientFilesAsByteArrays = CurrentInstanceContext1.ClientFilesAsByteArrays
            Me.Parameter1WaitCopy = CurrentInstanceContext1.Parameter1
            Me.Parameter2WaitCopyW = CurrentInstanceContext1.Parameter2W
            Me.Parameter3WaitCopy = CurrentInstanceContext1.Parameter3
            Me.ReturnValueWaitCopy = True
         End If

      Catch ex As Exception
         Me.Parameter1WaitCopy = Nothing
         Me.Parameter2WaitCopyW = Nothing
         Me.Parameter3WaitCopy = ex.Message
         Me.ReturnValueWaitCopy = False
      Finally
         Try
            If (CurrentClient1 IsNot Nothing) Then
               If (CType(CurrentClient1, IContextChannel).State = CommunicationState.Opened) Then
                  Try
                     CType(CurrentClient1, IContextChannel).Close()
                  Catch ex As Exception
                     CType(CurrentClient1, IContextChannel).Abort()
                  End Try
               Else
                  CType(CurrentClient1, IContextChannel).Abort()
               End If

               CurrentClient1 = Nothing
            End If

            If (CurrentDuplexFactory1 IsNot Nothing) Then
               If (CurrentDuplexFactory1.State = CommunicationState.Opened) Then
                  Try
                     CurrentDuplexFactory1.Close()
                  Catch ex As Exception
                     CurrentDuplexFactory1.Abort()
                  End Try
               Else
                  CurrentDuplexFactory1.Abort()
               End If

               CurrentDuplexFactory1 = Nothing
            End If

         Catch ex As Exception
         End Try
      End Try
   End Sub

   ''' <summary>
   ''' Builds the NetTcp binding used by every channel in this class. Sizes and quotas are raised to
   ''' Int32.MaxValue, security is off, reliable sessions follow Me.ReliableSession, and OpenTimeout
   ''' can be overridden from a text file beside the assembly. Callers adjust ReceiveTimeout and
   ''' InactivityTimeout afterwards where they wait for callbacks.
   ''' </summary>
   Private Function CreateClientBinding() As NetTcpBinding
      Dim ReturnValue As New NetTcpBinding()

      ' MaxBufferSize and MaxReceivedMessageSize hold the same value, which WCF requires for the
      ' default buffered transfer mode.
      ReturnValue.MaxBufferPoolSize = GENERAL_MAX
      ReturnValue.MaxBufferSize = GENERAL_MAX
      ReturnValue.MaxReceivedMessageSize = GENERAL_MAX
      ReturnValue.PortSharingEnabled = False
      ReturnValue.TransactionFlow = False
      ReturnValue.ListenBacklog = GENERAL_MAX
      ReturnValue.MaxConnections = GENERAL_MAX_CONNECTIONS

      ReturnValue.ReaderQuotas.MaxStringContentLength = GENERAL_MAX
      ReturnValue.ReaderQuotas.MaxDepth = 256
      ReturnValue.ReaderQuotas.MaxArrayLength = GENERAL_MAX
      ReturnValue.ReaderQuotas.MaxBytesPerRead = GENERAL_MAX
      ' Security is turned off at both message and transport level. The service's binding must use
      ' the same settings, or opening the channel fails.
      ReturnValue.Security.Mode = SecurityMode.None
      ReturnValue.Security.Message.ClientCredentialType = MessageCredentialType.None
      ReturnValue.Security.Transport.ProtectionLevel = ProtectionLevel.None
      ReturnValue.Security.Transport.ClientCredentialType = TcpClientCredentialType.None


      ' Must match the service's reliable-session setting, which is why InitServiceEndpoint asks
      ' the settings endpoint before building its binding.
      If ReturnValue.ReliableSession IsNot Nothing Then ReturnValue.ReliableSession.Enabled = Me.ReliableSession

      ' These are defaults. The Transact and wait workers raise ReceiveTimeout to 2 days and
      ' InactivityTimeout to 10 hours.
      ReturnValue.ReceiveTimeout = System.TimeSpan.FromSeconds(10)
      If ReturnValue.ReliableSession IsNot Nothing Then ReturnValue.ReliableSession.InactivityTimeout = System.TimeSpan.FromHours(10)
      ReturnValue.OpenTimeout = System.TimeSpan.FromSeconds(30)
      ReturnValue.CloseTimeout = System.TimeSpan.FromSeconds(30)
      ReturnValue.SendTimeout = System.TimeSpan.FromHours(10)

      Try
         ' The file holds ';'-separated name=value pairs, and only "opentimeout" is recognised, in
         ' any letter case. For example, "opentimeout=00:01:30" sets a 90 second OpenTimeout.
         Dim ConfigFileLocation As String = System.IO.Directory.GetParent(System.Reflection.Assembly.GetExecutingAssembly.Location).FullName & "\SYSPROSCSTimeouts.txt"
         Dim SCSSettings As String() = System.IO.File.ReadAllText(ConfigFileLocation).Split(CChar(";"))
         For Each SCSSetting As String In SCSSettings
            Dim SCSSettingArray() As String = SCSSetting.Split(CChar("="))
            If (SCSSettingArray.Length > 0) Then
               If (SCSSettingArray(0).ToLower() = "opentimeout") Then
                  ' A pair without "=", or a value TimeSpan.Parse rejects, throws and ends the
                  ' loop. Pairs applied earlier stay in effect, and otherwise OpenTimeout keeps
                  ' its 30 second default. A missing file leaves the default as well.
                  Dim openTimeOutValue As System.TimeSpan = System.TimeSpan.Parse(SCSSettingArray(1))
                  ReturnValue.OpenTimeout = openTimeOutValue
               End If
            End If
         Next

      Catch ex As Exception
         'Eat this exception do not disrupt any normal startup
      End Try

      Return ReturnValue
   End Function

   ''' <summary>
   ''' Asks the service's settings endpoint whether reliable sessions should be enabled. The result
   ''' is True when the setting is empty and when any step fails. The binding it uses is built from
   ''' the current Me.ReliableSession, which is False until this has returned at least once.
   ''' </summary>
   Private Function GetReliableSession(ByVal ServiceEndpoint As String, ByVal InitTimeOut As Double) As Boolean

      Dim SettingsFactory As Object = Nothing
      Dim CurrentSettings As ISYSPROCOMMSettings = Nothing
      Try

         Dim ClientBinding1 As NetTcpBinding = Me.CreateClientBinding()

         Dim ClientBindingString As String = String.Empty

         ' Side effect: this stores ServiceEndpoint as the main address before InitServiceEndpoint
         ' does the same.
         Me.MainEndPointAddress = ServiceEndpoint
         If (Not String.IsNullOrEmpty(ClientBindingString)) Then
            Me.MainBinding = ClientBindingString
         End If

         ' An address ending in "SOAP/Client" is turned into one ending in "SOAP/Settings". An
         ' address without that text is used unchanged.
         Dim settingEndPoint As New EndpointAddress(New Uri((Me.MainEndPointAddress.Replace("SOAP/Client", "SOAP/Settings"))), New System.ServiceModel.Channels.AddressHeader() {})
         SettingsFactory = New ChannelFactory(Of ISYSPROCOMMSettings)(ClientBinding1, settingEndPoint)
         CurrentSettings = SettingsFactory.CreateChannel()
         CType(CurrentSettings, IContextChannel).Open()
         CType(CurrentSettings, IContextChannel).OperationTimeout = System.TimeSpan.FromSeconds(InitTimeOut)
         Dim rSession As String = CurrentSettings.GetSettingValue("reliableSessionValue", String.Empty, String.Empty)
         ' Boolean.Parse accepts "true" or "false" in any letter case. Any other text throws, and
         ' the Catch below returns True.
         If String.IsNullOrEmpty(rSession) Then
            Return True
         Else
            Return Boolean.Parse(rSession)
         End If

      Catch
         Return True
      Finally
         Try
            If Not (CurrentSettings Is Nothing) Then
               If (CType(CurrentSettings, IContextChannel).State = CommunicationState.Opened) Then
                  Try
                     CType(CurrentSettings, IContextChannel).Close()
                  Catch ex As Exception
                     CType(CurrentSettings, IContextChannel).Abort()
                  End Try
               Else
                  CType(CurrentSettings, IContextChannel).Abort()
               End If

               CurrentSettings = Nothing
            End If
            ' SettingsFactory is declared Object, so these members are resolved late-bound, as
            ' with cf in the public methods.
            If Not (SettingsFactory Is Nothing) Then
               If (SettingsFactory.State = CommunicationState.Opened) Then
                  Try
                     SettingsFactory.Close()
                  Catch ex As Exception
                     SettingsFactory.Abort()
                  End Try
               Else
                  SettingsFactory.Abort()
               End If

               SettingsFactory = Nothing
            End If
         Catch ex As Exception

         End Try
      End Try
   End Function

   ''' <summary>
   ''' Records a byte payload twice. The main file gets its hex form via BitConverter, for example
   ''' "0A-FF", and the readable file gets the bytes decoded as text.
   ''' </summary>
   Private Sub WriteToFile(ByVal CallType As String, ByVal Parameter2W() As Byte, ByVal Parameter3 As String)
      Try
         WriteToFile(CallType, System.BitConverter.ToString(Parameter2W), Parameter3, False)

         ' Decoded with the system default encoding, so the readable line only reflects the data
         ' when the bytes are text in that encoding.
         Dim parameter2WString As String = System.Text.Encoding.Default.GetString(Parameter2W)

         ' The inner WriteToFile call has already incremented RecorderCounter, so this readable
         ' line carries a number one higher than the matching line in the main file.
         Dim writeCall As String = CallType & "#_,_#" & Me.RecorderCounter.ToString() & "#_,_#" & parameter2WString & "#_,_#" & Parameter3
         Dim writeCallArray() As String = New String() {writeCall}
         IO.File.AppendAllLines(Me.RecorderFileNameReadable, writeCallArray)

      Catch ex As Exception
         'No action needed just a way of recording calls
      End Try

   End Sub

   ''' <summary>
   ''' Appends one "#_,_#"-separated line (call type, counter, Parameter2, Parameter3) to the main
   ''' file, and by default the same line to the readable file. It then advances the counter. Any
   ''' I/O error is ignored.
   ''' </summary>
   Private Sub WriteToFile(ByVal CallType As String, ByVal Parameter2 As String, ByVal Parameter3 As String, Optional ByVal WriteReadable As Boolean = True)
      Try

         ' The first recorded call of this instance deletes both files, so each instance starts
         ' new logs.
         If (Me.RecorderCounter = 0) Then
            System.IO.File.Delete(Me.RecorderFileName)
            System.IO.File.Delete(Me.RecorderFileNameReadable)
         End If

         Dim writeCall As String = CallType & "#_,_#" & Me.RecorderCounter.ToString() & "#_,_#" & Parameter2 & "#_,_#" & Parameter3
         Dim writeCallArray() As String = New String() {writeCall}
         IO.File.AppendAllLines(Me.RecorderFileName, writeCallArray)


         ' The byte overload passes False here and writes its own decoded line to the readable
         ' file instead.
         If (WriteReadable) Then
            Dim writeCallReadable As String = CallType & "#_,_#" & Me.RecorderCounter.ToString() & "#_,_#" & Parameter2 & "#_,_#" & Parameter3
            Dim writeCallArrayReadable() As String = New String() {writeCallReadable}
            IO.File.AppendAllLines(Me.RecorderFileNameReadable, writeCallArrayReadable)
         End If

         Me.RecorderCounter += 1

      Catch ex As Exception
         'No action needed just a way of recording calls
      End Try

   End Sub

End Class
