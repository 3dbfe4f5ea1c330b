Imports System.Threading
Imports System.Reflection
Public Class CustomExceptionHandler

    ''' <summary>
    ''' Signature fits Application.ThreadException. The exception is appended to the log beside the
    ''' executing assembly. The Finally block shows its message to the user even if logging failed.
    ''' A logging failure is reported first, in its own message box.
    ''' </summary>
    Public Sub OnThreadException(ByVal sender As System.Object, ByVal t As ThreadExceptionEventArgs)
        Dim LogFileName As String = System.Reflection.Assembly.GetExecutingAssembly.Location & ".log"
        Try
            LogEvent(t.Exception, True, LogFileName)
        Catch ex As Exception
            Try
                MessageBox.Show("Error logging exception - " & ex.Message, "TimePortrait", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch
            End Try
        Finally

            MessageBox.Show("Error - " & t.Exception.Message & Environment.NewLine & Environment.NewLine & _
                            "The full error has been logged to " & LogFileName, "TimePortrait", MessageBoxButtons.OK, MessageBoxIcon.Error)


        End Try
    End Sub
End Class
