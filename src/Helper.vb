''' <summary>
''' Records compression statistics for benchmarking and does nothing unless
''' LoggingPerformanceRequired is True. CalculateBytes adds each call's sizes to running totals held
''' in the module, so the totals span every session in the process. It then computes per-call and
''' cumulative savings: original 1000 and after 250 give (1000 - 250) / 1000 * 100 = 75%, rounded to
''' a whole number. It pads the values into one fixed-width row and passes it to
''' LogPerformanceMessage, which appends the row to a per-session file in the temp folder, writing
''' the column header first when the file does not exist. A zero original size makes the percentage
''' conversion throw, and CalculateBytes swallows that, so the row is skipped though the totals
''' already grew.
''' </summary>
Public Module Helper
    Public LoggingPerformanceRequired As Boolean = False 'For performance benchmarking app
    Public LoggingPerformanceFileName As String
    Public CumBeforeCompress As Integer
    Public CumAfterCompress As Integer
    Public CumOriginalSize As Integer

    Public Sub LogPerformanceMessage(ByVal Session, ByVal MessageToLog)

        If LoggingPerformanceRequired Then

            Dim logger As System.IO.StreamWriter = Nothing
            LoggingPerformanceFileName = System.IO.Path.GetTempPath + "SYSPROCOMMLog_" + Session + "_Client.txt"
            If Not IO.File.Exists(LoggingPerformanceFileName) Then
                IO.File.WriteAllText(LoggingPerformanceFileName, "ScreensetName                                          Orig   B/Comp   A/Comp  Saved%  CumOrig CumB/Comp CumA/Comp CumSaved%" & Environment.NewLine)
            End If
            Try
                logger = New System.IO.StreamWriter(LoggingPerformanceFileName, True)
                logger.WriteLine(MessageToLog)
                logger.Close()
            Catch ex As Exception
            Finally
                If logger IsNot Nothing Then logger.Close()
            End Try

        End If
    End Sub

    Public Sub CalculateBytes(ByVal Session As String, ByVal ScreenSetName As String, ByVal OriginalSize As Integer, ByVal BeforeCompress As Integer, ByVal AfterCompress As Integer)

        If LoggingPerformanceRequired Then
            Try
                CumOriginalSize = CumOriginalSize + OriginalSize
                CumBeforeCompress = CumBeforeCompress + BeforeCompress
                CumAfterCompress = CumAfterCompress + AfterCompress
                Dim SavingsPercent As Integer = Math.Round((OriginalSize - AfterCompress) / OriginalSize * 100, 0)
                Dim TotSavingsPercent As Integer = Math.Round((CumOriginalSize - CumAfterCompress) / CumOriginalSize * 100, 0)

                LogPerformanceMessage(Session, ScreenSetName.PadRight(50) & " " & OriginalSize.ToString.PadLeft(8) & " " & BeforeCompress.ToString.PadLeft(8) & " " & AfterCompress.ToString.PadLeft(8) & " " & SavingsPercent.ToString.PadLeft(6) & "% " & CumOriginalSize.ToString.PadLeft(8) & "  " & CumBeforeCompress.ToString.PadLeft(8) & "  " & CumAfterCompress.ToString.PadLeft(8) & "   " & TotSavingsPercent.ToString.PadLeft(6) & "%")
            Catch ex As Exception

            End Try
        End If
    End Sub

End Module
