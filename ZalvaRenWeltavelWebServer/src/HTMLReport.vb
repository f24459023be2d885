Imports System.Text
Imports System.IO

Public Class HTMLReport

	Private mTemplateName As String
	Private mTemplatePath As String
	Private mTemplate As String

	Public Title As String
	Public Body As String

	''' <summary>
	''' The template is read once, here, so later edits to the file do not reach an existing report.
	''' If the file is in neither directory, a FileNotFoundException carrying the bare template name
	''' is thrown.
	''' </summary>
	Public Sub New(ByVal rTemplateName As String, Optional ByVal rBody As String = "", Optional ByVal rTitle As String = "")

		mTemplateName = rTemplateName
		Body = rBody
		Title = rTitle

		' The data directory is tried before the bin directory, so a template with the same name
		' in the data directory takes precedence.
		mTemplatePath = Path.Combine(Wasp.Globals.WebApp.DataDirectory, rTemplateName)
		If Not File.Exists(mTemplatePath) Then
			mTemplatePath = Path.Combine(Wasp.Globals.WebApp.BinDirectory, rTemplateName)
		End If
		If Not File.Exists(mTemplatePath) Then Throw New FileNotFoundException(rTemplateName)

		Using lStreamReader As StreamReader = File.OpenText(mTemplatePath)
			mTemplate = lStreamReader.ReadToEnd
		End Using

	End Sub

	''' <summary>
	''' Every occurrence of each token is replaced, one token at a time in this order. DATE and TIME
	''' each read the clock separately. DBID and USERNAME come from gzSession, so the current
	''' session's database and user must be set.
	''' </summary>
	Public Function GenerateHtml() As String

		Dim lzStringBuilder As New StringBuilder(mTemplate)

		lzStringBuilder = lzStringBuilder.Replace("{$TITLE$}", Title)
		lzStringBuilder = lzStringBuilder.Replace("{$DATE$}", Date.Now.ToLongDateString)
		lzStringBuilder = lzStringBuilder.Replace("{$TIME$}", Date.Now.ToLongTimeString)
		lzStringBuilder = lzStringBuilder.Replace("{$DBID$}", gzSession.WeltavelDb.DBID)
		lzStringBuilder = lzStringBuilder.Replace("{$USERNAME$}", gzSession.User.FullName)
		' Body goes in before PATH, so any {$PATH$} text inside Body is also replaced by the
		' template path.
		lzStringBuilder = lzStringBuilder.Replace("{$BODY$}", Body)
		lzStringBuilder = lzStringBuilder.Replace("{$PATH$}", mTemplatePath)

		Return lzStringBuilder.ToString

	End Function

End Class
