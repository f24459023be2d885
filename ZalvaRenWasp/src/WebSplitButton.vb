''' <summary>
''' Button with a separate arrow part: the main part raises Clicked, the arrow opens the
''' drop-down menu (Before_Dropdown first).
''' </summary>
Public Class WebSplitButton : Inherits WebButton

    ''' <summary>
    ''' rDropDownMenu Nothing gives the button a new empty menu, filled later through DropDownMenu.
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow, rDropDownMenu As WebContextMenu)
        MyBase.New(rBrowserWindow, "SplitButton", If(rDropDownMenu, New WebContextMenu(rBrowserWindow)))
    End Sub

End Class
