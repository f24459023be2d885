Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Weltavel.WebServer

''' <summary>
''' Standard plug-in: toolbar Plugins › Examples › Who am I?; shows a message box naming the user.
''' </summary>
Public Class WhoAmI
    Inherits WeltavelWebPlugInStandard

    Public Overrides ReadOnly Property Category As String
        Get
            Return "Examples"
        End Get
    End Property

    Public Overrides Function GetDescription() As String
        Return "Who am I?"
    End Function

    Public Overrides Function ToolTipText() As String
        Return "Shows who is logged on"
    End Function

    Public Overrides Function IsSupporting(rzUser As User, rzPrivileges As MemberPrivileges) As Boolean
        Return True
    End Function

    Public Overrides Function Execute(rBrowserWindow As WebBrowserWindow) As Integer
        rBrowserWindow.MsgBox("Who am I?", "You are logged on as " & gzSession.User.DisplayName)
        Return 0
    End Function
End Class

''' <summary>
''' Object-action plug-in: in an item's context menu; shows a message box naming the selected items.
''' </summary>
Public Class NameTheSelection
    Inherits WeltavelWebPlugInObjectAction

    Public Overrides Function GetDescription() As String
        Return "Name the selection"
    End Function

    Public Overrides Function IsSupporting(rzUser As User, rzPrivileges As MemberPrivileges, rzWeltavelObjects As WeltavelObjects) As Boolean
        Return rzWeltavelObjects.Count > 0
    End Function

    Public Overrides Function Execute(rBrowserWindow As WebBrowserWindow, rzWeltavelObjects As WeltavelObjects) As Integer
        Dim lstrNames As New List(Of String)
        For Each lzObject As WeltavelObject In rzWeltavelObjects
            lstrNames.Add(gzSession.Cache.ResolveObjectReferences(lzObject.ToString))
        Next
        rBrowserWindow.MsgBox("Name the selection", lstrNames.Count & " selected: " & String.Join(", ", lstrNames))
        Return 0
    End Function
End Class

''' <summary>
''' Custom-action plug-in: behind a form's custom-action button (display item PlugInClassName
''' "ExamplePlugIns.NameTheItem"); shows a message box naming the item.
''' </summary>
Public Class NameTheItem
    Inherits WeltavelWebPlugInCustomAction

    Public Overrides Function GetDescription() As String
        Return "Name the item"
    End Function

    Public Overrides Function Execute(rBrowserWindow As WebBrowserWindow, rzWeltavelObject As WeltavelObject) As Integer
        rBrowserWindow.MsgBox("Name the item", "This is " & gzSession.Cache.ResolveObjectReferences(rzWeltavelObject.ToString))
        Return 0
    End Function
End Class
