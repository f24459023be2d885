Imports ZalvaRen.Wasp

Partial Public Class UserControl_SelectGroupUser
    Inherits WebContainer

    Friend WithEvents MeButton As Wasp.WebButton
    Friend WithEvents MeDropdownButton As Wasp.WebSplitButton

    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, LayoutType.hbox)

        'This call is required by the Windows Form component.
        InitializeComponent()
    End Sub


    Friend WithEvents GroupUserCombo As Wasp.WebComboBox


    Private Sub InitializeComponent()

        ' 
        ' GroupUserCombo
        ' 
        Me.GroupUserCombo = New Wasp.WebComboBox(MyBase.BrowserWindow, True)
        Me.GroupUserCombo.Editable = True
        Me.GroupUserCombo.Flex = 1
        Me.GroupUserCombo.Margins = New Wasp.Margin(0, 0, 5, 0)
        Me.Controls.Add(Me.GroupUserCombo)

        Me.MeButton = New Wasp.WebButton(Me.BrowserWindow, Nothing)
        Me.MeButton.Text = "Me"

        Me.MeDropdownButton = New WebSplitButton(Me.BrowserWindow, Nothing)
        Me.MeDropdownButton.Text = "Me"
    End Sub

End Class
