Imports System.ServiceModel

''' <summary>
''' A duplex contract: callers must supply an object implementing ISYSPROCOMMClientCallback, as
''' ClientPingClientCallback does through its InstanceContext. Each Action is set to the plain
''' operation name.
''' </summary>
<ServiceContract([Namespace]:="http://SYSPROCOMMS", CallbackContract:=GetType(ISYSPROCOMMClientCallback))>
Public Interface ISYSPROCOMMClient
    <OperationContract(Action:="InitServerCommunication")>
    Function InitServerCommunication() As String

    <OperationContract(Action:="RetrieveCurrentSubscribers")>
    Function RetrieveCurrentSubscribers() As String

    <OperationContract(Action:="Transact")>
    Function Transact(Parameter1 As String, Parameter2 As Byte(), Parameter3 As String) As Boolean

    <OperationContract(Action:="StopBELMEVEL")>
    Function StopBELMEVEL(Parameter1 As String, Parameter2 As Byte(), Parameter3 As String) As Boolean

    <OperationContract(Action:="StartBELMEVEL")>
    Function StartBELMEVEL(Parameter1 As String, Parameter2 As String, Parameter3 As String) As String

    ''' <summary>
    ''' Its parameters match ClientWaitCopyCallback, which treats a fourth argument of
    ''' ServerToClient or ClientToServer as the direction.
    ''' </summary>
    <OperationContract(Action:="WaitCopy")>
    Function WaitCopy(Parameter1 As String, Parameter2 As List(Of Byte()), Parameter3 As List(Of String), Parameter4 As String) As Boolean

    <OperationContract(Action:="PingClient")>
    Function PingClient(Parameter1 As String) As String

End Interface

''' <summary>
''' Every callback is one-way, so the sender does not wait for the client's handler to finish;
''' ClientCallbackListener implements them.
''' </summary>
Public Interface ISYSPROCOMMClientCallback
    <OperationContract(IsOneWay:=True)>
    Sub ClientStartBELMEVELCallback(Parameter1 As String, Parameter2 As String, Parameter3 As String)

    <OperationContract(IsOneWay:=True)>
    Sub ClientTransactCallback(Parameter1 As String, Parameter2 As Byte(), Parameter3 As String)

    <OperationContract(IsOneWay:=True)>
    Sub ClientWaitCopyCallback(Parameter1 As String, Parameter2 As List(Of Byte()), Parameter3 As List(Of String), Parameter4 As String)

    <OperationContract(IsOneWay:=True)>
    Sub ClientPingClientCallback(Parameter1 As String)
End Interface
