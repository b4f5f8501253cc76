Imports System.ServiceModel

''' <summary>
''' A request-reply contract with no callback; GetSettingValue returns one setting as a string.
''' </summary>
<ServiceContract([Namespace]:="http://SYSPROCOMMSettings")>
Public Interface ISYSPROCOMMSettings

    <OperationContract(Action:="GetSettingValue")>
    Function GetSettingValue(ByVal SettingName As String, ByVal Parameter1 As String, ByVal Parameter2 As String) As String

End Interface
