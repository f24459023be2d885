Imports System.IO
Imports System.Xml

Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

''' <summary>
''' Keeps one user's name/value settings as strings in memory and stores them in an XML file named
''' after the user. When Autosave is on, each change rewrites the whole file.
''' </summary>
Public Class WeltavelWebUserSettings

	Public ReadOnly Property User As User
	Public ReadOnly Property Filepath As String
	Public Property Autosave As Boolean

	Private mSettings As KeyedCollection

	Public Sub New(ByVal rUser As User,
				   ByVal rAutosave As Boolean)

		Me.User = rUser
		Autosave = rAutosave

		' CreateDirectory does nothing if the folder already exists, so the constructor can run
		' every time.
		Dim strFolder As String = Path.Combine(WebApp.DataDirectory, "Settings")
		Directory.CreateDirectory(strFolder)
		' Colons in the ObjectID become underscores in the file name; for example, "a:b" gives
		' "a_b.xml".
		Filepath = Path.Combine(strFolder, rUser.ObjectID.Replace(CChar(":"), "_"c) + ".xml")
		Call Load()

	End Sub

	''' <summary>
	''' Replaces the in-memory settings with the contents of the file. A missing or unparseable file
	''' leaves the set empty, and any Setting element without a Name or Value is logged and skipped.
	''' </summary>
	Public Sub Load()

		mSettings = New KeyedCollection()

		If Not File.Exists(Filepath) Then Exit Sub

		Dim doc As New XmlDocument
		Dim no As XmlNodeList
		Dim mainNode As XmlElement
		Try
			doc.Load(Filepath)
		Catch ex As XmlException
			Console.WriteLine($"Unable to load settings for user: {User.Userid}({User.ObjectID}{ControlChars.NewLine}{WeltavelError.CIM106(Filepath).ToString(True, True)}")
			Exit Sub
		End Try
		mainNode = CType(doc.DocumentElement, XmlElement)
		' The XPath is absolute, so only Setting elements directly under a root Settings element
		' are read.
		no = mainNode.SelectNodes("/Settings/Setting")
		For Each nd As XmlNode In no
			Dim strKey As String = ""
			Dim strValue As String = ""
			Try
				strKey = nd.Attributes("Name").Value
				strValue = nd.Attributes("Value").Value
			Catch ex As NullReferenceException
				Console.WriteLine($"Unable to load setting for user: {User.Userid}({User.ObjectID}{ControlChars.NewLine}{WeltavelError.CIM104(Filepath, strKey).ToString(True, True)}")
				Continue For
			End Try
			mSettings.Add(strValue, strKey)
		Next

	End Sub

	''' <summary>
	''' Rewrites the whole file from the collection in its current order. IO errors are logged and
	''' otherwise ignored.
	''' </summary>
	Public Sub Save()

		Try

			' FileMode.Create truncates any existing file, so keys that have been deleted
			' disappear from disk.
			Using fs As New FileStream(Filepath, FileMode.Create)
				Using xmlWriter As New XmlTextWriter(fs, Nothing)
					xmlWriter.Formatting = Formatting.Indented

					Call xmlWriter.WriteStartElement("Settings")
					' The collection is walked by position from 1 to Count, reading each key and
					' value.
					For index As Integer = 1 To mSettings.Count

						Call xmlWriter.WriteStartElement("Setting")
						Call xmlWriter.WriteAttributeString("Name", mSettings.Key(index))
						Call xmlWriter.WriteAttributeString("Value", CStr(mSettings.Item(index)))
						Call xmlWriter.WriteEndElement()

					Next index

					Call xmlWriter.WriteEndElement()
					Call xmlWriter.Close()

				End Using
				Call fs.Close()
			End Using

		Catch ex As IOException
			Console.WriteLine($"Unable to save settings for user: {User.Userid}({User.ObjectID}{ControlChars.NewLine}{WeltavelError.CIM107(Filepath, ex).ToString(True, True)}")
			Exit Sub
		End Try

	End Sub

	Public Function GetInteger(ByVal rstrKey As String,
							   ByVal rintDefault As Integer) As Integer

		If Not mSettings.Exists(rstrKey) Then Return rintDefault
		' Stored text is converted when it is read; a value that is present but not numeric throws
		' instead of returning the default.
		Return Convert.ToInt32(mSettings.Item(rstrKey))

	End Function

	Public Function GetString(ByVal rstrKey As String,
							  ByVal rstrDefault As String) As String

		If Not mSettings.Exists(rstrKey) Then Return rstrDefault
		Return CType(mSettings.Item(rstrKey), String)

	End Function

	Public Function GetBoolean(ByVal rstrKey As String,
							   ByVal rblnDefault As Boolean) As Boolean

		If Not mSettings.Exists(rstrKey) Then Return rblnDefault
		Return CType(mSettings.Item(rstrKey), Boolean)

	End Function

	Public Sub SetInteger(ByVal rstrKey As String,
						  ByVal rintValue As Integer)

		mSettings.AddReplace(CStr(rintValue), rstrKey)
		If Me.Autosave Then Call Save()

	End Sub

	Public Sub SetString(ByVal rstrKey As String,
						 ByVal rstrValue As String)

		mSettings.AddReplace(rstrValue, rstrKey)
		If Me.Autosave Then Call Save()

	End Sub

	Public Sub SetBoolean(ByVal rstrKey As String,
						  ByVal rblnValue As Boolean)

		' CStr writes "True" or "False", which GetBoolean's CType converts back.
		mSettings.AddReplace(CStr(rblnValue), rstrKey)
		If Me.Autosave Then Call Save()

	End Sub

	''' <summary>
	''' Plugin settings are namespaced in the shared store: plugin "Map" with key "Zoom" is stored
	''' as "PLUGIN_Map_Zoom". With Autosave on, the file is written twice, once in SetInteger and
	''' again here.
	''' </summary>
	Public Sub PluginSettings_Set(ByVal rstrPluginName As String,
								  ByVal rstrKey As String,
								  ByVal rintValue As Integer)

		Call SetInteger($"PLUGIN_{rstrPluginName}_{rstrKey}", rintValue)
		If Me.Autosave Then Call Save()

	End Sub

	Public Sub PluginSettings_Set(ByVal rstrPluginName As String,
								  ByVal rstrKey As String,
								  ByVal rstrValue As String)

		Call SetString($"PLUGIN_{rstrPluginName}_{rstrKey}", rstrValue)
		If Me.Autosave Then Call Save()

	End Sub

	Public Sub PluginSettings_Set(ByVal rstrPluginName As String,
								  ByVal rstrKey As String,
								  ByVal rblnValue As Boolean)

		Call SetBoolean($"PLUGIN_{rstrPluginName}_{rstrKey}", rblnValue)
		If Me.Autosave Then Call Save()

	End Sub

	Public Function PluginSettings_Get(ByVal rstrPluginName As String,
									   ByVal rstrKey As String,
									   ByVal rintDefault As Integer) As Integer

		Return GetInteger($"PLUGIN_{rstrPluginName}_{rstrKey}", rintDefault)

	End Function

	Public Function PluginSettings_Get(ByVal rstrPluginName As String,
									   ByVal rstrKey As String,
									   ByVal rstrDefault As String) As String

		Return GetString($"PLUGIN_{rstrPluginName}_{rstrKey}", rstrDefault)

	End Function

	Public Function PluginSettings_Get(ByVal rstrPluginName As String,
									   ByVal rstrKey As String,
									   ByVal rblnDefault As Boolean) As Boolean

		Return GetBoolean($"PLUGIN_{rstrPluginName}_{rstrKey}", rblnDefault)

	End Function

	Public Sub Delete(ByVal rstrKey As String)

		' Deleting a key that does not exist changes nothing, yet the file is still rewritten when
		' Autosave is on.
		If mSettings.Exists(rstrKey) Then mSettings.Remove(rstrKey)
		If Me.Autosave Then Call Save()

	End Sub

	Public Function Exists(ByVal rstrKey As String) As Boolean

		Return mSettings.Exists(rstrKey)

	End Function

	Public ReadOnly Property Keys As Strings
		Get
			Return mSettings.Keys
		End Get
	End Property

End Class
