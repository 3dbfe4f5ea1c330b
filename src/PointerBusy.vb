' Switches the Windows Forms mouse pointer and can put back the pointer that was showing when the
' object was made. The constructor records Cursor.Current through Class_Initialize, so create the
' instance before calling SetPointer; RestorePointer returns to that recorded pointer, not to the
' one set by the last SetPointer call.
Imports System.Windows.Forms.Cursor
Imports System.Windows.Forms.Cursors

Public Class PointerBusy

	' ----------------------------------------------------------------------
	Private originalPointer As Cursor
	' ----------------------------------------------------------------------
	Public Sub SetPointer(Optional ByRef newPointer As Cursor = Nothing)
		' With no argument, the wait cursor is shown.
		If newPointer Is Nothing Then newPointer = WaitCursor
		Current = newPointer
	End Sub
	' ----------------------------------------------------------------------
	Public Sub RestorePointer()
		Current = originalPointer
	End Sub
	' ----------------------------------------------------------------------
	' ----------------------------------------------------------------------
	Private Sub Class_Initialize()
		originalPointer = Current
	End Sub ' Class_Initialize
	' ----------------------------------------------------------------------
	Public Sub New()
		MyBase.New()
		Class_Initialize()
	End Sub

	' ----------------------------------------------------------------------
	Private Sub Class_Terminate()
		RestorePointer()
	End Sub ' Class_Terminate
	' ----------------------------------------------------------------------

End Class
