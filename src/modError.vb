''' <summary>
''' The project's error report.
''' </summary>
Module modError

    ''' <summary>
    ''' Writes the message, which tells the error and where it happened, as one line to standard error.
    ''' </summary>
    Sub DealError(ByVal sMessage As String)
        Console.Error.WriteLine(sMessage)
    End Sub
End Module
