''' <summary>
''' The program's start: unhandled exceptions on the UI thread go to CustomExceptionHandler.
''' </summary>
Module Startup

    Public Sub Main()
        Dim theExceptionHandler As New CustomExceptionHandler
        AddHandler Application.ThreadException, AddressOf theExceptionHandler.OnThreadException
        Application.Run(New DatabaseWizard)
    End Sub

End Module
