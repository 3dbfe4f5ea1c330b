Imports System.IO

Namespace NetworkShares

''' <summary>
''' Describes one share. All values are fixed in the constructor.
''' </summary>
Public Class Share

	Private _server As String
	Private _netName As String
	Private _path As String
	Private _shareType As ShareType
	Private _remark As String

	Public Sub New(ByVal server As String, ByVal netName As String, ByVal path As String, ByVal shareType As ShareType, ByVal remark As String)
		_server = server
		_netName = netName
		_path = path
		_shareType = shareType
		_remark = remark
	End Sub

	Public ReadOnly Property Server() As String
		Get
			Return Me._server
		End Get
	End Property

	Public ReadOnly Property NetName() As String
		Get
			Return Me._netName
		End Get
	End Property

	Public ReadOnly Property Path() As String
		Get
			Return Me._path
		End Get
	End Property

	Public ReadOnly Property ShareType() As ShareType
		Get
			Return Me._shareType
		End Get
	End Property

	Public ReadOnly Property Remark() As String
		Get
			Return Me._remark
		End Get
	End Property

	''' <summary>
	''' Disk shares are folders. Admin disk shares count only when they have a non-empty NetName.
	''' Device, IPC, printer and any other types are not folders.
	''' </summary>
	Public ReadOnly Property IsFileSystem() As Boolean
		Get
			If _shareType = ShareType.Disk Then Return True

			If (_shareType = ShareType.Device OrElse _shareType = ShareType.DeviceAdmin) Then
				Return False
			ElseIf (_shareType = ShareType.IPC OrElse _shareType = ShareType.IPCAdmin) Then
				Return False
			ElseIf (_shareType = ShareType.Printer OrElse _shareType = ShareType.PrinterAdmin) Then
				Return False
			ElseIf _shareType = ShareType.DiskAdmin AndAlso Not IsNothing(_netName) AndAlso _netName.Length > 0 Then
				Return True
			End If
			Return False
		End Get
	End Property

	Public ReadOnly Property Root() As DirectoryInfo
		Get
			If Not IsFileSystem Then Return Nothing

			' A local share with a path uses that path directly. Every other share is opened by
			' its UNC name from ToString.
			If IsNothing(_server) OrElse _server.Length = 0 Then
				If IsNothing(_path) OrElse _path.Length = 0 Then
					Return New DirectoryInfo(ToString())
				Else
					Return New DirectoryInfo(_path)
				End If
			Else
				Return New DirectoryInfo(ToString())
			End If
		End Get
	End Property

	Public Overrides Function ToString() As String
		' No server means this machine. For example, NetName "Data" on machine PC1 gives
		' \\PC1\Data.
		If IsNothing(_server) OrElse _server.Length = 0 Then Return "\\" & Environment.MachineName() & "\" & _netName
		Return "\\" & _server & "\" & _netName
	End Function

	''' <summary> Determine if a path (relative or absolute) matches this share. The path must be the same as the share path or be a subdirectory in order to match. </summary>
	''' <param name="path"> Relative or absolute. </param>
	Public Function MatchesPath(ByVal path As String) As Boolean
		' An empty or Nothing path matches every share. The test ignores case, so share path
		' "C:\Data" matches "c:\data\logs" but not "C:\Database".
		If IsNothing(path) OrElse path.Length = 0 Then Return True
		Dim folder As String = _path.ToLower.TrimEnd("\"c)
		Return path.ToLower = folder OrElse path.ToLower.StartsWith(folder & "\")
	End Function

End Class

End Namespace
