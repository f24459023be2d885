Imports ZalvaRen.Wasp

''' <summary>
''' Holds three extra string values alongside the check box; they stay Nothing until a caller sets
''' them, since the constructor only forwards its arguments to the base check box.
''' </summary>
Public Class FieldCheckBoxItem : Inherits WebCheckBoxItem

    Public Property SortKey As String
    Public Property ReportingDbName As String
    Public Property ValidLinkKey As String

    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow, ByVal rGroup As String, ByVal rObjectId As String, ByVal rText As String)
        MyBase.New(rBrowserWindow, rGroup, rObjectId, rText)
    End Sub

End Class
