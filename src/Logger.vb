''' <summary>
''' Forwards messages and exceptions to the GeneralFuncs log beside the executing assembly, logging
''' exceptions as non-critical.
''' </summary>
Public Class Logger


    Public Enum EventCategoryType

        ec_ErrorLog = 0
        ec_OperationLog = 1

    End Enum

    Public Sub LogEvent(ByVal Message As String, ByVal EventCategory As EventCategoryType)
        GeneralFuncs.LogEvent(Message)
    End Sub

    Public Sub LogEvent(ByVal ex As System.Exception)
        GeneralFuncs.LogEvent(ex, False)
    End Sub

End Class
