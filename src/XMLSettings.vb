' Keeps application settings in an XML file whose root ApplicationSettings element holds Section
' elements, each with Key children carrying Name and Value attributes. The constructor loads the
' file into one XmlDocument, or creates an empty one on disk, and every later read and write goes
' through that in-memory document. The public overloads only fill in defaults and forward to
' DeleteKeyFunc, GetSettingFunc, GetSettingFunc_Int32 or SaveSettingFunc. Each change saves the
' whole document to the file at once, and after a failed step the file is reloaded so memory
' matches disk again. Errors mostly come back as a False result or a ByRef Exception rather than
' being thrown to the caller.
Imports System.Xml
Imports System.Text
Imports System.IO

Public Class XMLSettings

	''' <summary>
	''' Settings file path, kept trimmed because it is only assigned through the XMLFileName setter.
	''' </summary>
	Private strXMLFileName As String
	''' <summary>
	''' The one in-memory copy that every method reads and changes; after a failed create or load it
	''' can be Nothing or have no root element.
	''' </summary>
	Private theXMLDocument As XmlDocument

	''' <summary>
	''' Nothing is thrown from here: a missing file without CreateIfNotFound, or a create or load
	''' error, is reported only through Ex, so callers must check Ex after construction.
	''' </summary>
	Public Sub New( _
		ByVal FileName As String _
		, ByVal CreateIfNotFound As Boolean _
		, Optional ByRef Ex As Exception = Nothing _
		)

		' Goes through the property so the name is trimmed before the existence check, e.g. "
		' app.xml " becomes "app.xml".
		XMLFileName = FileName
		If Not File.Exists(XMLFileName) Then
			If CreateIfNotFound Then
				CreateXMLFile(Ex)
			Else
				' No document is built on this path, so theXMLDocument stays Nothing.
				Ex = New Exception("File not found - " & FileName)
			End If
		Else
			LoadXMLFile(Ex)
		End If


	End Sub

	Public Property XMLFileName() As String
		Get
			Return strXMLFileName
		End Get
		Set(ByVal Value As String)
			' A Nothing value throws NullReferenceException at Trim. Changing the name does not
			' reload anything; the next save writes the current document to the new path.
			strXMLFileName = Value.Trim
		End Set
	End Property

	Public Overloads Function DeleteKey( _
			ByVal SectionName As String _
		) As Boolean
		Dim SilentErrors As Boolean = False
		' An empty KeyName tells DeleteKeyFunc to remove the whole section, so this form deletes a
		' section with all its keys.
		Return DeleteKeyFunc(SectionName, "", SilentErrors, Nothing)
	End Function
	Public Overloads Function DeleteKey( _
			ByVal SectionName As String _
		, ByVal KeyName As String _
		) As Boolean
		Dim SilentErrors As Boolean = False
		Return DeleteKeyFunc(SectionName, KeyName, SilentErrors, Nothing)
	End Function
	''' <summary>
	''' With SilentErrors True, no message boxes appear when the save fails. The result is also True
	''' when the section or key did not exist.
	''' </summary>
	Public Overloads Function DeleteKey( _
			ByVal SectionName As String _
		, ByVal KeyName As String _
		, ByRef SilentErrors As Boolean _
		) As Boolean
		Return DeleteKeyFunc(SectionName, KeyName, SilentErrors, Nothing)
	End Function
	Public Overloads Function DeleteKey( _
			ByVal SectionName As String _
		, ByVal KeyName As String _
		, ByRef SilentErrors As Boolean _
		, ByRef Ex As Exception _
		) As Boolean
		Return DeleteKeyFunc(SectionName, KeyName, SilentErrors, Ex)
	End Function
	
	''' <summary>
	''' KeyNameWasFound tells a stored value that equals DefaultValue apart from a missing key.
	''' </summary>
	Public Overloads Function GetSetting( _
			ByVal SectionName As String _
		, ByVal KeyName As String _
		, ByVal DefaultValue As String _
		, ByRef theLogger As Logger _
		, ByRef KeyNameWasFound As Boolean _
		) As String
		Return GetSettingFunc(SectionName, KeyName, DefaultValue, theLogger, False, Nothing, KeyNameWasFound)
	End Function
	Public Overloads Function GetSetting( _
			ByVal SectionName As String _
		, ByVal KeyName As String _
		, ByVal DefaultValue As String _
		, ByRef KeyNameWasFound As Boolean _
		) As String
		Return GetSettingFunc(SectionName, KeyName, DefaultValue, Nothing, False, Nothing, KeyNameWasFound)
	End Function
	Public Overloads Function GetSetting( _
			ByVal SectionName As String _
		, ByVal KeyName As String _
		, ByVal DefaultValue As String _
		, ByRef theLogger As Logger _
		) As String
		' The found flag is not passed back to the caller.
		Return GetSettingFunc(SectionName, KeyName, DefaultValue, theLogger, False, Nothing, Nothing)
	End Function
	Public Overloads Function GetSetting( _
			ByVal SectionName As String _
		, ByVal KeyName As String _
		, ByVal DefaultValue As String _
		) As String
		Dim KeyNameWasFound As Boolean
		Return GetSettingFunc(SectionName, KeyName, DefaultValue, Nothing, False, Nothing, KeyNameWasFound)
	End Function
	Public Overloads Function GetSetting( _
			ByVal SectionName As String _
		, ByVal KeyName As String _
		) As String
		Dim KeyNameWasFound As Boolean
		' A missing key yields an empty string.
		Return GetSettingFunc(SectionName, KeyName, "", Nothing, False, Nothing, KeyNameWasFound)
	End Function

	''' <summary>
	''' Same lookup, but the stored text is decrypted with Triple DES using strTDESKey; an entry
	''' that fails to decrypt is deleted and DefaultValue returned, as GetSettingFunc describes.
	''' </summary>
	Public Overloads Function GetSettingEncrypted( _
			ByVal SectionName As String _
		, ByVal KeyName As String _
		, ByVal DefaultValue As String _
		, ByRef theLogger As Logger _
		, ByVal strTDESKey As String _
		, ByRef KeyNameWasFound As Boolean _
		) As String
		Return GetSettingFunc(SectionName, KeyName, DefaultValue, theLogger, True, strTDESKey, KeyNameWasFound)
	End Function
	Public Overloads Function GetSettingEncrypted( _
			ByVal SectionName As String _
		, ByVal KeyName As String _
		, ByVal DefaultValue As String _
		, ByRef theLogger As Logger _
		, ByVal strTDESKey As String _
		) As String
		Dim KeyNameWasFound As Boolean
		Return GetSettingFunc(SectionName, KeyName, DefaultValue, theLogger, True, strTDESKey, KeyNameWasFound)
	End Function
	Public Overloads Function GetSettingEncrypted( _
			ByVal SectionName As String _
		, ByVal KeyName As String _
		, ByRef theLogger As Logger _
		, ByVal strTDESKey As String _
		) As String
		Dim KeyNameWasFound As Boolean
		Return GetSettingFunc(SectionName, KeyName, "", theLogger, True, strTDESKey, KeyNameWasFound)
	End Function

	''' <summary>
	''' Adds the section and key when absent, overwrites Value otherwise, and writes the file at
	''' once; without SilentErrors a failure shows message boxes before False is returned.
	''' </summary>
	Public Overloads Function SaveSetting( _
			ByVal SectionName As String _
		, ByVal KeyName As String _
		, ByVal Value As String _
		) As Boolean
		Return SaveSettingFunc(SectionName, KeyName, Value, False, Nothing, False, Nothing)
	End Function
	Public Overloads Function SaveSetting( _
			ByVal SectionName As String _
		, ByVal KeyName As String _
		, ByVal Value As String _
		, ByVal SilentErrors As Boolean _
		) As Boolean
		Return SaveSettingFunc(SectionName, KeyName, Value, SilentErrors, Nothing, False, Nothing)
	End Function
	Public Overloads Function SaveSetting( _
			ByVal SectionName As String _
		, ByVal KeyName As String _
		, ByVal Value As String _
		, ByVal SilentErrors As Boolean _
		, ByRef Ex As Exception _
		) As Boolean
		Return SaveSettingFunc(SectionName, KeyName, Value, SilentErrors, Ex, False, Nothing)
	End Function
	''' <summary>
	''' The file receives whatever EncryptStringTripleDES returns, so the value must be read back
	''' with GetSettingEncrypted and the same key.
	''' </summary>
	Public Overloads Function SaveSettingEncrypted( _
			ByVal SectionName As String _
		, ByVal KeyName As String _
		, ByVal Value As String _
		, ByVal SilentErrors As Boolean _
		, ByVal strTDESKey As String _
		) As Boolean
		Return SaveSettingFunc(SectionName, KeyName, Value, SilentErrors, Nothing, True, strTDESKey)
	End Function
	Public Overloads Function SaveSettingEncrypted( _
			ByVal SectionName As String _
		, ByVal KeyName As String _
		, ByVal Value As String _
		, ByVal SilentErrors As Boolean _
		, ByRef Ex As Exception _
		, ByVal strTDESKey As String _
		) As Boolean
		Return SaveSettingFunc(SectionName, KeyName, Value, SilentErrors, Ex, True, strTDESKey)
	End Function

	''' <summary>
	''' The value is read as text. If GeneralFuncs.IsNumeric rejects it under allowedNumberStyles, or
	''' it is no Int32 under them, DefaultValue is returned. For example, "12" gives 12 and "abc" gives
	''' the default.
	''' </summary>
	Public Overloads Function GetSetting( _
			ByVal SectionName As String _
		, ByVal KeyName As String _
		, ByVal DefaultValue As Integer _
		, ByVal allowedNumberStyles As System.Globalization.NumberStyles _
		, ByRef theLogger As Logger _
		, ByRef KeyNameWasFound As Boolean _
		) As Integer
		Return GetSettingFunc_Int32(SectionName, KeyName, DefaultValue, allowedNumberStyles, theLogger, False, Nothing, KeyNameWasFound)
	End Function
	Public Overloads Function GetSetting( _
			ByVal SectionName As String _
		, ByVal KeyName As String _
		, ByVal DefaultValue As Integer _
		, ByVal allowedNumberStyles As System.Globalization.NumberStyles _
		, ByRef KeyNameWasFound As Boolean _
		) As Integer
		Return GetSettingFunc_Int32(SectionName, KeyName, DefaultValue, allowedNumberStyles, Nothing, False, Nothing, KeyNameWasFound)
	End Function
	Public Overloads Function GetSetting( _
			ByVal SectionName As String _
		, ByVal KeyName As String _
		, ByVal DefaultValue As Integer _
		, ByVal allowedNumberStyles As System.Globalization.NumberStyles _
		, ByRef theLogger As Logger _
		) As Integer
		Return GetSettingFunc_Int32(SectionName, KeyName, DefaultValue, allowedNumberStyles, theLogger, False, Nothing, Nothing)
	End Function
	Public Overloads Function GetSetting( _
			ByVal SectionName As String _
		, ByVal KeyName As String _
		, ByVal DefaultValue As Integer _
		, ByVal allowedNumberStyles As System.Globalization.NumberStyles _
		) As Integer
		Dim KeyNameWasFound As Boolean
		Return GetSettingFunc_Int32(SectionName, KeyName, DefaultValue, allowedNumberStyles, Nothing, False, Nothing, KeyNameWasFound)
	End Function


#Region "Internals"

	''' <summary>
	''' Builds a root-only document and writes it to disk at once, so the file exists before the
	''' first save. Throwing and catching the wrapper inside the handler gives it a stack trace
	''' before it is handed back through ex.
	''' </summary>
	Private Sub CreateXMLFile(ByRef ex As Exception)
		Try
			theXMLDocument = New XmlDocument
			theXMLDocument.LoadXml("<?xml version=""1.0"" encoding=""UTF-8""?>" + ControlChars.CrLf + "<ApplicationSettings>" + ControlChars.CrLf + "</ApplicationSettings>")
			theXMLDocument.Save(XMLFileName)
		Catch ExpThrown As Exception
			Try
				Throw New Exception("CreateXMLFile - Error creating XML file (" & XMLFileName & "): ", ExpThrown)
			Catch ex2 As Exception
				ex = ex2
			End Try
		End Try
	End Sub
	Private Sub LoadXMLFile(ByRef ex As Exception)
		Dim theXmlTextReader As XmlTextReader
		Try
			theXmlTextReader = New XmlTextReader(XMLFileName)
			' With no resolver, external resources referenced by the file, such as a DTD, are not
			' fetched while loading.
			theXmlTextReader.XmlResolver = Nothing
			theXMLDocument = New XmlDocument
			theXMLDocument.Load(theXmlTextReader)
			' Closing here, and in the handler, keeps the file from staying open.
			theXmlTextReader.Close()
			theXmlTextReader = Nothing
		Catch ExpThrown As Exception
			' The reader is Nothing when its constructor itself failed, e.g. for a missing file.
			If Not IsNothing(theXmlTextReader) Then theXmlTextReader.Close()
			Try
				Throw New Exception("LoadXMLFile - Error loading XML file (" & XMLFileName & "): ", ExpThrown)
			Catch ex2 As Exception
				ex = ex2
			End Try
		End Try
	End Sub

	''' <summary>
	''' Returns True when the target was removed or never existed, and False only on error, with Ex
	''' set.
	''' </summary>
	Private Function DeleteKeyFunc( _
			ByVal SectionName As String _
		, ByVal KeyName As String _
		, ByRef SilentErrors As Boolean _
		, ByRef Ex As Exception _
		) As Boolean
		Dim LoadEx As Exception
		Dim Msg As String
		Dim theSectionNode As XmlNode
		Dim theKeyNode As XmlNode

		Try
			' Names match case-insensitively. The stored name and the argument are both folded to
			' upper case for ASCII a-z only, so "database" finds a section named "DataBase".
			theSectionNode = theXMLDocument.SelectSingleNode("//Section[translate(@Name, 'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')=translate('" + SectionName + "', 'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')]")
			' A missing section counts as success and nothing is saved.
			If IsNothing(theSectionNode) Then Return True
			' This branch serves the one-argument DeleteKey.
			If KeyName = "" Then
				' Remove the section node from the root
				Dim theDeleteRootNode As XmlNode
				theDeleteRootNode = theXMLDocument.DocumentElement
				theDeleteRootNode.RemoveChild(theSectionNode)
			Else
				theKeyNode = theSectionNode.SelectSingleNode("descendant::Key[translate(@Name, 'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')=translate('" + KeyName + "', 'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')]")
				If IsNothing(theKeyNode) Then Return True
				theSectionNode.RemoveChild(theKeyNode)
			End If

			' Save the XML
			Try
				theXMLDocument.Save(XMLFileName)

			Catch ExpThrown As Exception

				Msg = "DeleteKey - Error Saving XML Settings File: " + ExpThrown.ToString
				Ex = ExpThrown

				If Not SilentErrors Then MsgBox("DeleteKey - Error Saving XML Settings File: " + ExpThrown.ToString)

				' Reloading from disk undoes the in-memory removal, so the document again matches
				' the unsaved file.
				LoadXMLFile(LoadEx)
				If Not IsNothing(LoadEx) Then
					Msg = Msg + ControlChars.CrLf + ControlChars.CrLf + LoadEx.ToString
					Ex = LoadEx
					If Not SilentErrors Then MsgBox(LoadEx.ToString)
				End If
				' The outer handler below catches this wrapper, stores it in Ex and returns False.
				Throw New Exception(Msg, Ex)
			End Try

			Return True

		Catch ExpThrown As Exception
			Ex = ExpThrown
			Return False
		End Try
	End Function
	''' <summary>
	''' The default goes in as text, so a missing key gives DefaultValue.ToString, which parses back
	''' to the same number: default 5 with no key returns 5.
	''' </summary>
	Public Function GetSettingFunc_Int32( _
			ByVal SectionName As String _
		, ByVal KeyName As String _
		, ByVal DefaultValue As Integer _
		, ByVal allowedNumberStyles As System.Globalization.NumberStyles _
		, ByRef theLogger As Logger _
		, ByVal IsEncrypted As Boolean _
		, ByVal strTDESKey As String _
		, ByRef KeyNameWasFound As Boolean _
		) As Integer
		Dim theReturnValue As String

		theReturnValue = GetSettingFunc( _
			SectionName _
			, KeyName _
			, DefaultValue.ToString _
			, theLogger _
			, IsEncrypted _
			, strTDESKey _
			, KeyNameWasFound _
			)
		Dim theNumber As Integer
		' Both checks must pass. TryParse uses the invariant culture, so under
		' NumberStyles.Integer "12" gives 12 on any machine, while "3000000000" overflows Int32
		' and falls back to DefaultValue.
		If GeneralFuncs.IsNumeric(theReturnValue, allowedNumberStyles) AndAlso Int32.TryParse(theReturnValue, allowedNumberStyles, System.Globalization.NumberFormatInfo.InvariantInfo, theNumber) Then
			Return theNumber
		Else
			Return DefaultValue
		End If

	End Function
	''' <summary>
	''' Starts from DefaultValue and replaces it only when the key is found; KeyNameWasFound is
	''' reset first, so it reports this call alone. If two sections or keys differ only in letter
	''' case, the first in document order is used.
	''' </summary>
	Private Function GetSettingFunc( _
			ByVal SectionName As String _
		, ByVal KeyName As String _
		, ByVal DefaultValue As String _
		, ByRef theLogger As Logger _
		, ByVal IsEncrypted As Boolean _
		, ByVal strTDESKey As String _
		, ByRef KeyNameWasFound As Boolean _
		) As String
		Dim theReturnValue As String = DefaultValue
		Dim theSectionNode As XmlNode
		Dim theKeyNode As XmlNode
		Dim ex As Exception
		Dim ex2 As Exception
		Dim Msg As String

		KeyNameWasFound = False
		Try
			theSectionNode = theXMLDocument.SelectSingleNode("//Section[translate(@Name, 'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')=translate('" + SectionName + "', 'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')]")
			If Not IsNothing(theSectionNode) Then
				theKeyNode = theSectionNode.SelectSingleNode("descendant::Key[translate(@Name, 'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')=translate('" + KeyName + "', 'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')]")
				If Not IsNothing(theKeyNode) Then
					KeyNameWasFound = True
					' A Key element with no Value attribute throws here; the handler below shows a
					' message box and DefaultValue is still returned.
					theReturnValue = theKeyNode.Attributes("Value").Value

					If IsEncrypted Then
						theReturnValue = GeneralFuncs.DecryptStringTripleDES(theReturnValue, strTDESKey, ex)
						If Not IsNothing(ex) Then

							' This read and, once the entry is removed, the next read fall back to
							' the default. The delete runs with SilentErrors True, so it shows no
							' message box of its own.
							theReturnValue = DefaultValue
							KeyNameWasFound = False
							If DeleteKeyFunc(SectionName, KeyName, True, ex2) Then
								Msg = "Settings key """ + SectionName + " / " + KeyName + """ could not be decrypted, and was deleted." + "  The decryption error was - " + ex.GetType.ToString + ": " + ex.Message
							Else
								Msg = "Settings key """ + SectionName + " / " + KeyName + """ could not be decrypted, and could not be deleted.  " + "    The decryption error was - " + ex.GetType.ToString + ": " + ex.Message + ".  " + "    The delete error was - " + ex2.GetType.ToString + ": " + ex2.Message
							End If
							' With a logger, the problem is only logged. Without one, it is
							' thrown, and the handler below turns it into a message box; either
							' way the default is returned.
							If Not theLogger Is Nothing Then
								theLogger.LogEvent(Msg, Logger.EventCategoryType.ec_OperationLog)
							Else
								Throw New Exception(Msg, ex)
							End If

						End If
					End If
				End If
			End If
			theKeyNode = Nothing
			theSectionNode = Nothing
		Catch exception As System.Exception
			MessageBox.Show("Error Getting Setting from file - " & exception.ToString, "TimePortrait", MessageBoxButtons.OK, MessageBoxIcon.Error)
		End Try

		Return theReturnValue
	End Function
	''' <summary>
	''' Steps run in order: ensure a root element, find or add the section, find the key, encrypt,
	''' add or update the key, then save. A failing step reloads the file to drop in-memory edits
	''' and throws a wrapper, which the outer handler stores in Ex before returning False.
	''' </summary>
	Private Function SaveSettingFunc( _
			ByVal SectionName As String _
		, ByVal KeyName As String _
		, ByVal Value As String _
		, ByRef SilentErrors As Boolean _
		, ByRef Ex As Exception _
		, ByVal IsEncrypted As Boolean _
		, ByVal strTDESKey As String _
		) As Boolean
		Dim LoadEx As Exception
		Dim Msg As String
		Dim theNewAttribute As XmlAttribute
		Dim theSectionNode As XmlNode
		Dim theKeyNode As XmlNode
		Dim theNewKeyNode As XmlNode
		Dim theRootNode As XmlNode


		Try ' #########################################################
		' ### Make sure that we have an XML Document
		If IsNothing(theXMLDocument.DocumentElement) Then
			' A document with no root, such as one left empty by a failed load, gets the empty
			' ApplicationSettings element before anything is added.
			Try
				theXMLDocument.LoadXml("<?xml version=""1.0"" encoding=""UTF-8""?>" + ControlChars.CrLf + "<ApplicationSettings>" + ControlChars.CrLf + "</ApplicationSettings>")
			Catch ExpThrown As Exception

				Msg = "SaveSetting - Error creating XML Settings Document - " + Ex.Message
				Ex = ExpThrown

				If Not SilentErrors Then MsgBox(Msg)
				LoadXMLFile(LoadEx)
				If Not IsNothing(LoadEx) Then
					Msg = Msg + ControlChars.CrLf + ControlChars.CrLf + LoadEx.ToString
					Ex = LoadEx
					If Not SilentErrors Then MsgBox(LoadEx.ToString)
				End If
				Throw New Exception(Msg, Ex)
			End Try
		End If

		' ### Retrieve the Section node
		theSectionNode = theXMLDocument.SelectSingleNode("//Section[translate(@Name, 'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')=translate('" + SectionName + "', 'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')]")

		' ### If the Section node does not exist, create it
		If IsNothing(theSectionNode) Then
			Try
				' The name is stored as given, so the first writer's spelling is kept, while later
				' lookups still match any ASCII case.
				theSectionNode = theXMLDocument.CreateNode(XmlNodeType.Element, "Section", "")

				theNewAttribute = theXMLDocument.CreateAttribute("Name")
				theNewAttribute.Value = SectionName

				theSectionNode.Attributes.SetNamedItem(theNewAttribute)

				theRootNode = theXMLDocument.DocumentElement
				theRootNode.AppendChild(theSectionNode)

			Catch ExpThrown As Exception

				Msg = "SaveSetting - Error creating XML Settings Section: " + ExpThrown.Message
				Ex = ExpThrown

				If Not SilentErrors Then MsgBox(Msg)

				LoadXMLFile(LoadEx)
				If Not IsNothing(LoadEx) Then
					Msg = Msg + ControlChars.CrLf + ControlChars.CrLf + LoadEx.ToString
					Ex = LoadEx
					If Not SilentErrors Then MsgBox(LoadEx.ToString)
				End If
				Throw New Exception(Msg, Ex)
			End Try
		End If

		' ### Retrieve the Key node
		theKeyNode = theSectionNode.SelectSingleNode("descendant::Key[translate(@Name, 'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')=translate('" + KeyName + "', 'abcdefghijklmnopqrstuvwxyz','ABCDEFGHIJKLMNOPQRSTUVWXYZ')]")

		' ### Encrypt the value if required
		If IsEncrypted Then
			' Encryption runs before the key node is touched, so a failure leaves an existing
			' value unchanged.
			Dim ex2 As Exception
			Value = GeneralFuncs.EncryptStringTripleDES(Value, strTDESKey, ex2)
			If Not IsNothing(ex2) Then
				Msg = "SaveSetting - Error Encrypting XML Settings Value: " + ex2.ToString
				Ex = ex2
				If Not SilentErrors Then MsgBox(Msg)
				' Nothing is saved: the reload drops a section that was just added in memory.
				LoadXMLFile(LoadEx)
				If Not IsNothing(LoadEx) Then
					Msg = Msg + ControlChars.CrLf + ControlChars.CrLf + LoadEx.ToString
					Ex = LoadEx
					If Not SilentErrors Then MsgBox(LoadEx.ToString)
				End If
				Throw New Exception(Msg, Ex)
			End If
		End If

		' ### If the Key node does not exist, create it
		If IsNothing(theKeyNode) Then
			Try
				' New keys are appended at the end of the section.
				theKeyNode = theXMLDocument.CreateNode(XmlNodeType.Element, "Key", "")
				theNewAttribute = theXMLDocument.CreateAttribute("Name")
				theNewAttribute.Value = KeyName
				theKeyNode.Attributes.SetNamedItem(theNewAttribute)
				theNewAttribute = theXMLDocument.CreateAttribute("Value")
				theNewAttribute.Value = Value
				theKeyNode.Attributes.SetNamedItem(theNewAttribute)

				theSectionNode.AppendChild(theKeyNode)
			Catch ExpThrown As Exception

				Msg = "SaveSetting - Error creating XML Settings Key: " + ExpThrown.Message
				Ex = ExpThrown

				If Not SilentErrors Then MsgBox(Msg)
				LoadXMLFile(LoadEx)
				If Not IsNothing(LoadEx) Then
					Msg = Msg + ControlChars.CrLf + ControlChars.CrLf + LoadEx.ToString
					Ex = LoadEx
					If Not SilentErrors Then MsgBox(LoadEx.ToString)
				End If
				Throw New Exception(Msg, Ex)
			End Try
		Else
			' The existing Name spelling is kept; only Value is replaced.
			theKeyNode.Attributes("Value").Value = Value
		End If

		' Save the XML
		Try
			' The whole document is written, including any section created above.
			theXMLDocument.Save(XMLFileName)

		Catch ExpThrown As Exception

			Msg = "SaveSetting - Error Saving XML Settings File: " + ExpThrown.Message
			Ex = ExpThrown

			If Not SilentErrors Then MsgBox(Msg)
			' Reloading undoes the unsaved change in memory.
			LoadXMLFile(LoadEx)
			If Not IsNothing(LoadEx) Then
				Msg = Msg + ControlChars.CrLf + ControlChars.CrLf + LoadEx.ToString
				Ex = LoadEx
				If Not SilentErrors Then MsgBox(LoadEx.ToString)
			End If
			Throw New Exception(Msg, Ex)
		End Try
		theNewAttribute = Nothing
		theKeyNode = Nothing
		theSectionNode = Nothing
		theRootNode = Nothing

		Return True
		Catch ExpThrown As Exception
			' Every failing step ends here, so Ex holds the wrapper whose InnerException is that
			' step's error or the reload error.
			Ex = ExpThrown
			Return False
		End Try
		' #########################################################
	End Function
#End Region

End Class
