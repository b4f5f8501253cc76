' Part of the stand-in server: the net.tcp transport of NetTcpBinding, with an accept of its own for Mono.
' Mono's net.tcp listener can lose a client that connects while another channel closes or while the listener
' begins to wait, and that client then waits without end for the answer to its preamble. This listener takes
' each client from a TcpListener of its own and hands it to Mono's net.tcp session channel, which does the rest.
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.ServiceModel
Imports System.ServiceModel.Channels

Public Class OwnAcceptTcpTransport
    Inherits TcpTransportBindingElement

    Public Sub New(ByVal Original As TcpTransportBindingElement)
        MyBase.New(Original)
    End Sub

    Public Overrides Function Clone() As BindingElement
        Return New OwnAcceptTcpTransport(Me)
    End Function

    Public Overrides Function BuildChannelListener(Of TChannel As {Class, IChannel})(ByVal context As BindingContext) As IChannelListener(Of TChannel)
        Dim MonoListener As IChannelListener(Of TChannel) = MyBase.BuildChannelListener(Of TChannel)(context)
        If GetType(TChannel) IsNot GetType(IDuplexSessionChannel) Then Return MonoListener
        Return New OwnAcceptListener(Of TChannel)(MonoListener, context.Binding)
    End Function

    'Turns a binding into the same binding with this transport.
    Public Shared Function Apply(ByVal Binding As Binding) As CustomBinding
        Dim Changed As New CustomBinding(Binding)
        Dim Transport As TcpTransportBindingElement = Changed.Elements.Find(Of TcpTransportBindingElement)()
        Changed.Elements(Changed.Elements.IndexOf(Transport)) = New OwnAcceptTcpTransport(Transport)
        Return Changed
    End Function

    Private Class OwnAcceptListener(Of TChannel As {Class, IChannel})
        Inherits ChannelListenerBase(Of TChannel)

        Private Const AnyInstance As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance
        'Mono's listener is never opened: it only gives the settings that its channels take.
        Private ReadOnly MonoListener As IChannelListener(Of TChannel)
        Private ReadOnly Listener As TcpListener
        Private ReadOnly Accept As Func(Of TimeSpan, TChannel)

        Public Sub New(ByVal MonoListener As IChannelListener(Of TChannel), ByVal Timeouts As IDefaultCommunicationTimeouts)
            MyBase.New(Timeouts)
            Me.MonoListener = MonoListener
            Listener = New TcpListener(IPAddress.Any, MonoListener.Uri.Port)
            Accept = AddressOf OnAcceptChannel
        End Sub

        Public Overrides ReadOnly Property Uri As Uri
            Get
                Return MonoListener.Uri
            End Get
        End Property

        Public Overrides Function GetProperty(Of T As Class)() As T
            Return MonoListener.GetProperty(Of T)()
        End Function

        ''' <summary>
        ''' The timeout is ignored: AcceptTcpClient blocks until a client connects or the
        ''' TcpListener stops, whereas a WCF listener's AcceptChannel gives up with a
        ''' TimeoutException once its timeout runs out.
        ''' </summary>
        Protected Overrides Function OnAcceptChannel(ByVal timeout As TimeSpan) As TChannel
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            Dim Info As Object = MonoListener.GetType().GetField("info", AnyInstance).GetValue(MonoListener)
            Dim ChannelType As Type = GetType(TcpTransportBindingElement).Assembly.GetType("System.ServiceModel.Channels.NetTcp.TcpDuplexSessionChannel")
            Return CType(Activator.CreateInstance(ChannelType, AnyInstance, Nothing, New Object() {Me, Info, Client}, Nothing), TChannel)
        End Function

        Protected Overrides Function OnBeginAcceptChannel(ByVal timeout As TimeSpan, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
            Return Accept.BeginInvoke(timeout, callback, state)
        End Function

        Protected Overrides Function OnEndAcceptChannel(ByVal result As IAsyncResult) As TChannel
            Return Accept.EndInvoke(result)
        End Function

        ''' <summary>
        ''' Waiting for a channel throws NotSupportedException here, while WCF listeners answer
        ''' WaitForChannel with whether a channel is ready.
        ''' </summary>
        Protected Overrides Function OnWaitForChannel(ByVal timeout As TimeSpan) As Boolean
            Throw New NotSupportedException()
        End Function

        Protected Overrides Function OnBeginWaitForChannel(ByVal timeout As TimeSpan, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
            Throw New NotSupportedException()
        End Function

        Protected Overrides Function OnEndWaitForChannel(ByVal result As IAsyncResult) As Boolean
            Throw New NotSupportedException()
        End Function

        Protected Overrides Sub OnOpen(ByVal timeout As TimeSpan)
            Listener.Start()
        End Sub

        Protected Overrides Function OnBeginOpen(ByVal timeout As TimeSpan, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
            Dim Open As Action(Of TimeSpan) = AddressOf OnOpen
            ' The delegate, not the caller's state, becomes the result's AsyncState, unlike WCF,
            ' where AsyncState is the state given to BeginOpen; BeginClose below does the same.
            Return Open.BeginInvoke(timeout, callback, Open)
        End Function

        Protected Overrides Sub OnEndOpen(ByVal result As IAsyncResult)
            CType(result.AsyncState, Action(Of TimeSpan)).EndInvoke(result)
        End Sub

        Protected Overrides Sub OnClose(ByVal timeout As TimeSpan)
            Listener.Stop()
        End Sub

        Protected Overrides Function OnBeginClose(ByVal timeout As TimeSpan, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
            Dim Close As Action(Of TimeSpan) = AddressOf OnClose
            Return Close.BeginInvoke(timeout, callback, Close)
        End Function

        Protected Overrides Sub OnEndClose(ByVal result As IAsyncResult)
            CType(result.AsyncState, Action(Of TimeSpan)).EndInvoke(result)
        End Sub

        Protected Overrides Sub OnAbort()
            Listener.Stop()
        End Sub
    End Class

End Class
