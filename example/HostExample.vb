' The host's part: it makes the control by its ProgId and calls it as a COM host would.
' Input, one call a line: Method|Parameter1|Parameter2|Parameter3
' Output, one line a call: the return value and the three parameters as they come back.
Module HostExample

    Sub Main()
        Dim Control As Object = CreateObject("RenneNo.InteropUserControl")
        Dim Line As String = Console.ReadLine()
        While Line IsNot Nothing
            Dim Fields As String() = (Line & "|||").Split("|"c)
            Dim Parameter1 As String = Fields(1), Parameter2 As String = Fields(2), Parameter3 As String = Fields(3)
            Dim Parameter2W As Byte() = System.Text.Encoding.Default.GetBytes(Parameter2)
            Dim Result As Object = Nothing
            Select Case Fields(0)
                Case "InitServiceEndpoint" : Result = Control.InitServiceEndpoint(Parameter1, Parameter2)
                Case "RetrieveCurrentSubscribers" : Result = Control.RetrieveCurrentSubscribers(Parameter1, Parameter2)
                Case "StartBELMEVEL" : Result = Control.StartBELMEVEL(Parameter1, Parameter2, Parameter3)
                Case "Transact" : Result = Control.Transact(Parameter1, Parameter2, Parameter3)
                Case "TransactW" : Result = Control.TransactW(Parameter1, Parameter2W, Parameter3)
                Case "WaitCopy" : Result = Control.WaitCopy(Parameter1, Parameter2, Parameter3)
                Case "WaitCopyW" : Result = Control.WaitCopyW(Parameter1, Parameter2W, Parameter3)
                Case "StopBELMEVEL" : Result = Control.StopBELMEVEL(Parameter1, Parameter2, Parameter3)
                Case Else : Result = "unknown method " & Fields(0)
            End Select
            If Fields(0).EndsWith("W") Then Parameter2 = If(Parameter2W Is Nothing, "", System.Text.Encoding.Default.GetString(Parameter2W))
            Console.WriteLine(Result & "|" & Parameter1 & "|" & Parameter2 & "|" & Parameter3)
            Line = Console.ReadLine()
        End While
    End Sub

End Module
