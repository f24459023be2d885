Imports ZalvaRen.Wasp
Partial Class Form_Chart
    Inherits WebForm

    Friend WithEvents Chart As UserControl_ChartManager

    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, LayoutType.fit)

        'This call is required by the Windows Form component.
        InitializeComponent()
    End Sub


    Private Sub InitializeComponent()
        Me.IconCls = "weltavel-icon-chart"

        Me.Chart = New UserControl_ChartManager(MyBase.BrowserWindow)
        Me.Chart.Flex = 1
        Me.Controls.Add(Me.Chart)

        Me.Height = Wasp.Height.Absolute(500)
        Me.Width = Wasp.Width.Absolute(700)
    End Sub

End Class
