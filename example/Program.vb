''' <summary>
''' Raises a custom error for each error code on the command line, prints what the handlers get,
''' and logs each error to FFErrorLog.log in the current directory and to the log table.
''' </summary>
Module Program
    WithEvents m_Error As _Error

    Sub Main(ByVal args() As String)
        m_Error = New _Error(New DatabaseWrapper(Environment.GetEnvironmentVariable("SELDANIX_DB")))
        m_Error.EnableTextLogging = True
        m_Error.EnableDBLogging = True
        For Each code As String In args
            m_Error.ThrowFFCustomError(CInt(code))
        Next
    End Sub

    Sub OnCustomError(ByVal ex As FFException) Handles m_Error.FFCustomError
        Console.WriteLine("Custom error " & ex.ErrorCode & " (number " & ex.ErrorNumber & ")")
        Console.WriteLine("  English: " & ex.Message)
        Console.WriteLine("  " & ex.Language & ": " & ex.AlternateMessage)
        m_Error.WriteToFile(ex)
        m_Error.WriteToDB(ex)
    End Sub

    Sub OnRunTimeError(ByVal ex As Exception) Handles m_Error.FFRunTimeError
        Console.WriteLine("Run-time error: " & ex.Message)
        m_Error.WriteToFile(ex)
        m_Error.WriteToDB(ex)
    End Sub
End Module
