''' <summary>
''' Builds a small HTML help page in memory from styled spans. The Add methods put a `&lt;BR&gt;`
''' line break before their span unless nothing has been written yet, while the Insert methods
''' append to the current line. Each span uses the class head1, text or example, and HTMLToString
''' wraps the collected body in a stylesheet for those classes. Initialise empties the buffer so the
''' formatter can be reused.
''' </summary>
Public Class HelpTextFormatter

	Private mstrHTMLText As String = ""

	Public Sub Initialise()
		mstrHTMLText = ""
	End Sub

	Public Sub AddHead(ByVal rstrHeading As String)
		If mstrHTMLText <> "" Then
			NewLine()
		End If
		AddSpan("head1", rstrHeading)
	End Sub


	Public Sub AddExample(ByVal rstrText As String)
		If mstrHTMLText <> "" Then
			NewLine()
		End If
		InsertExample(rstrText)
	End Sub

	Public Sub InsertExample(ByVal rstrText As String)
		AddSpan("example", rstrText)
	End Sub

	Public Sub InsertText(ByVal rstrText As String)
		AddSpan("text", rstrText)
	End Sub

	Public Sub AddText(ByVal rstrText As String)
		If mstrHTMLText <> "" Then
			NewLine()
		End If
		InsertText(rstrText)
	End Sub


	Private Sub AddSpan(ByVal rstrClassName As String, ByVal rstrText As String)
		' Inline #EX ... #/EX markers become a nested example span, so "Run #EXdir#/EX" shows dir
		' in the example style inside the outer span. The order is sound because "#EX" never
		' matches inside "#/EX", where the hash is followed by a slash.
		rstrText = rstrText.Replace("#EX", "<span class=""example"">")
		rstrText = rstrText.Replace("#/EX", "</span>")
		mstrHTMLText &= "<span class=""" & rstrClassName & """>" & rstrText & "</span>"
	End Sub

	Public Sub NewLine()
		mstrHTMLText &= "<BR>" & vbCrLf
	End Sub

	Public Function HTMLToString() As String

		Dim lstrReturn As String

		lstrReturn = "<head>" & vbCrLf
		lstrReturn &= "<style type=""text/css"">" & vbCrLf
		lstrReturn &= "<!--" & vbCrLf
		lstrReturn &= ".head1 { color:#000000; font-family:Arial; font-size:14; font-weight:bold; text-decoration:none; }" & vbCrLf
		lstrReturn &= ".text { color:green; font-family:Arial; font-size:12; text-decoration:none; }" & vbCrLf
		lstrReturn &= ".example { color:blue; font-family:courier, arial; font-size:11;  text-decoration:none; }" & vbCrLf
		lstrReturn &= "-->" & vbCrLf
		lstrReturn &= "</style>" & vbCrLf
		lstrReturn &= "</head>" & vbCrLf
		lstrReturn &= "<body bgcolor=""FFFFFF"">" & vbCrLf
		lstrReturn &= mstrHTMLText & vbCrLf & "</body>"

		Return lstrReturn
	End Function

End Class
