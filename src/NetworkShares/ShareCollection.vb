Imports System.Runtime.InteropServices

Namespace NetworkShares

''' <summary>
''' The shares of this machine, as Windows lists them.
''' </summary>
Public Class ShareCollection

	Private Const MAX_PREFERRED_LENGTH As Integer = -1
	Private Const NERR_Success As Integer = 0
	Private Const ERROR_MORE_DATA As Integer = 234

	Private Declare Unicode Function NetShareEnum Lib "Netapi32.dll" Alias "NetShareEnum" _
			(ByVal servername As String, _
			 ByVal level As Integer, _
			 ByRef bufptr As IntPtr, _
			 ByVal prefmaxlen As Integer, _
			 ByRef entriesread As Integer, _
			 ByRef totalentries As Integer, _
			 ByRef resume_handle As Integer) As Integer

	Private Declare Function NetApiBufferFree Lib "Netapi32.dll" Alias "NetApiBufferFree" _
			(ByVal lpBuffer As IntPtr) As Integer

	<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
	Private Structure SHARE_INFO_2
		Public NetName As String
		Public ShareType As Integer
		Public Remark As String
		Public Permissions As Integer
		Public MaxUses As Integer
		Public CurrentUses As Integer
		Public Path As String
		Public Password As String
	End Structure

	''' <summary>
	''' A local path under a folder that this machine shares becomes the share's UNC name followed by
	''' the rest of the path; the deepest such share is used. Any other path comes back unchanged, as
	''' it does where Windows cannot list the shares.
	''' </summary>
	Public Shared Function PathToUnc(ByVal fileName As String) As String
		Dim bestShare As Share = Nothing
		For Each aShare As Share In LocalShares()
			If aShare.IsFileSystem AndAlso aShare.MatchesPath(fileName) Then
				If bestShare Is Nothing OrElse aShare.Path.Length > bestShare.Path.Length Then bestShare = aShare
			End If
		Next
		If bestShare Is Nothing Then Return fileName
		Dim rest As String = fileName.Substring(bestShare.Path.TrimEnd("\"c).Length).TrimStart("\"c)
		If rest = "" Then Return bestShare.ToString()
		Return bestShare.ToString() & "\" & rest
	End Function

	Private Shared Function LocalShares() As ArrayList
		Dim shares As New ArrayList
		Dim buffer As IntPtr = IntPtr.Zero
		Dim entriesRead As Integer
		Dim totalEntries As Integer
		Dim resumeHandle As Integer
		Try
			Dim result As Integer = NetShareEnum(Nothing, 2, buffer, MAX_PREFERRED_LENGTH, entriesRead, totalEntries, resumeHandle)
			If result = NERR_Success OrElse result = ERROR_MORE_DATA Then
				Dim entrySize As Integer = Marshal.SizeOf(GetType(SHARE_INFO_2))
				For index As Integer = 0 To entriesRead - 1
					Dim info As SHARE_INFO_2 = CType(Marshal.PtrToStructure(New IntPtr(buffer.ToInt64 + index * entrySize), GetType(SHARE_INFO_2)), SHARE_INFO_2)
					shares.Add(New Share("", info.NetName, info.Path, CType(info.ShareType, ShareType), info.Remark))
				Next
			End If
		Catch ex As Exception
			' No Netapi32 (not Windows): no shares to map to.
			GeneralFuncs.LogEvent(ex, False)
		Finally
			If buffer <> IntPtr.Zero Then NetApiBufferFree(buffer)
		End Try
		Return shares
	End Function

End Class

End Namespace
