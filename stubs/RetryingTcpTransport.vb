' Part of the stand-in server: the net.tcp transport of NetTcpBinding with one change for Mono.
' Mono's net.tcp listener can miss a client that connects just as it begins to wait, and then waits for the
' next client or its whole receive timeout. This listener waits five seconds at a time, so that Mono's listener
' loop asks again and takes the waiting client. The sessions keep the binding's receive timeout.
Imports System.ServiceModel
Imports System.ServiceModel.Channels

Public Class RetryingTcpTransport
    Inherits TcpTransportBindingElement

    Public Sub New(ByVal Original As TcpTransportBindingElement)
        MyBase.New(Original)
    End Sub

    Public Overrides Function Clone() As BindingElement
        Return New RetryingTcpTransport(Me)
    End Function

    Public Overrides Function BuildChannelListener(Of TChannel As {Class, IChannel})(ByVal context As BindingContext) As IChannelListener(Of TChannel)
        Return New RetryingListener(Of TChannel)(MyBase.BuildChannelListener(Of TChannel)(context), context.Binding)
    End Function

    'Turns a binding into the same binding with this transport.
    Public Shared Function Apply(ByVal Binding As Binding) As CustomBinding
        Dim Retrying As New CustomBinding(Binding)
        Dim Transport As TcpTransportBindingElement = Retrying.Elements.Find(Of TcpTransportBindingElement)()
        Retrying.Elements(Retrying.Elements.IndexOf(Transport)) = New RetryingTcpTransport(Transport)
        Return Retrying
    End Function

    Private Class RetryingListener(Of TChannel As {Class, IChannel})
        Inherits ChannelListenerBase(Of TChannel)

        Private ReadOnly Inner As IChannelListener(Of TChannel)
        Private ReadOnly Accept As Func(Of TimeSpan, TChannel)

        Public Sub New(ByVal Inner As IChannelListener(Of TChannel), ByVal Timeouts As IDefaultCommunicationTimeouts)
            MyBase.New(Timeouts)
            Me.Inner = Inner
            Accept = AddressOf OnAcceptChannel
        End Sub

        Public Overrides ReadOnly Property Uri As Uri
            Get
                Return Inner.Uri
            End Get
        End Property

        Public Overrides Function GetProperty(Of T As Class)() As T
            Return Inner.GetProperty(Of T)()
        End Function

        'No channel after five seconds: Mono's listener loop asks again.
        Protected Overrides Function OnAcceptChannel(ByVal timeout As TimeSpan) As TChannel
            Return Inner.AcceptChannel(TimeSpan.FromSeconds(5))
        End Function

        Protected Overrides Function OnBeginAcceptChannel(ByVal timeout As TimeSpan, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
            Return Accept.BeginInvoke(timeout, callback, state)
        End Function

        Protected Overrides Function OnEndAcceptChannel(ByVal result As IAsyncResult) As TChannel
            Return Accept.EndInvoke(result)
        End Function

        Protected Overrides Function OnWaitForChannel(ByVal timeout As TimeSpan) As Boolean
            Return Inner.WaitForChannel(timeout)
        End Function

        Protected Overrides Function OnBeginWaitForChannel(ByVal timeout As TimeSpan, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
            Return Inner.BeginWaitForChannel(timeout, callback, state)
        End Function

        Protected Overrides Function OnEndWaitForChannel(ByVal result As IAsyncResult) As Boolean
            Return Inner.EndWaitForChannel(result)
        End Function

        Protected Overrides Sub OnOpen(ByVal timeout As TimeSpan)
            Inner.Open(timeout)
        End Sub

        Protected Overrides Function OnBeginOpen(ByVal timeout As TimeSpan, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
            Return Inner.BeginOpen(timeout, callback, state)
        End Function

        Protected Overrides Sub OnEndOpen(ByVal result As IAsyncResult)
            Inner.EndOpen(result)
        End Sub

        Protected Overrides Sub OnClose(ByVal timeout As TimeSpan)
            Inner.Close(timeout)
        End Sub

        Protected Overrides Function OnBeginClose(ByVal timeout As TimeSpan, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
            Return Inner.BeginClose(timeout, callback, state)
        End Function

        Protected Overrides Sub OnEndClose(ByVal result As IAsyncResult)
            Inner.EndClose(result)
        End Sub

        Protected Overrides Sub OnAbort()
            Inner.Abort()
        End Sub
    End Class

End Class
