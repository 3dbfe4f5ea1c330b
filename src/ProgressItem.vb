' Holds one progress entry's image, text and status, and ToString returns only the text.
Imports System.Drawing

Friend Class ProgressItem
    Friend Enum ProgressStatus
        NotSet
        Working
        Failure
        Success
    End Enum

    Friend theImage As Image
    Friend theText As String
    Friend theSuccess As ProgressStatus
    Public Overrides Function ToString() As String
        Return Me.theText
    End Function
End Class
