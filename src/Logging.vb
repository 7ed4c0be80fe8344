''' <summary>
''' Appends the run's messages to the log file that Main chose (strLogFile).
''' </summary>
Module Logging
    Public Sub WriteLog(ByVal strMessage As String)
        IO.File.AppendAllText(strLogFile, Date.Now & " " & strMessage & Environment.NewLine)
    End Sub
End Module
