Imports ZalvaRen.Wasp
Partial Class Form_Grid
    Inherits WebForm

    Friend WithEvents Grid As UserControl_Grid


    Private Sub InitializeComponent()
        Maximizable = True
        ResizableEdges = PanelEdge.All
        Iconcls = "x-fa fa-th"

        Grid = New UserControl_Grid(BrowserWindow)
        Grid.Flex = 1
        Controls.Add(Grid)

        Width = Wasp.Width.Percentage(80)
        Height = Wasp.Height.Percentage(80)
        MinWidth = Wasp.Width.Absolute(400)
        MinHeight = Wasp.Height.Absolute(400)
    End Sub
End Class
