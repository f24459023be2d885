Partial Class Form_AttachmentProperties

    Inherits Wasp.WebForm

    Friend WithEvents FileTitle As Wasp.WebContainer
    Friend WithEvents FileIcon As Wasp.WebHtmlArea
    Friend WithEvents txtFileName As Wasp.WebLabel
    Friend WithEvents txtLastUpdated As Wasp.WebTextBox
    Friend WithEvents txtFileSize As Wasp.WebTextBox
    Friend WithEvents txtFilePath As Wasp.WebTextBox
    Friend WithEvents txtItemLibraryID As Wasp.WebTextBox

    Private Sub InitializeComponent()
        ResizableEdges = Wasp.PanelEdge.None

        IconCls = "weltavel-icon-properties"

        FileTitle = New Wasp.WebContainer(BrowserWindow, Wasp.LayoutType.hbox)
        FileTitle.Width = Wasp.Width.Absolute(500)
        FileTitle.Height = Wasp.Height.Absolute(32)
        FileTitle.Margins = New Wasp.Margin(5)
        Controls.Add(FileTitle)

        FileIcon = New Wasp.WebHtmlArea(BrowserWindow, False)
        FileIcon.Height = Wasp.Height.Absolute(32)
        FileIcon.Width = Wasp.Width.Absolute(32)
        FileTitle.Controls.Add(FileIcon)

        txtFileName = New Wasp.WebLabel(BrowserWindow, False)
        txtFileName.Flex = 1
        txtFileName.Margins = New Wasp.Margin(5)
        FileTitle.Controls.Add(txtFileName)

        txtLastUpdated = New Wasp.WebTextBox(BrowserWindow, Wasp.WebTextBox.TextboxType.SingleLine)
        txtLastUpdated.Label = "Last Updated:"
        txtLastUpdated.ReadOnly = True
        txtLastUpdated.Width = Wasp.Width.Absolute(270)
        txtLastUpdated.LabelWidth = Wasp.Width.Absolute(100)
        txtLastUpdated.Margins = New Wasp.Margin(5)
        Controls.Add(txtLastUpdated)

        txtFileSize = New Wasp.WebTextBox(BrowserWindow, Wasp.WebTextBox.TextboxType.SingleLine)
        txtFileSize.Label = "Size:"
        txtFileSize.ReadOnly = True
        txtFileSize.Width = Wasp.Width.Absolute(350)
        txtFileSize.LabelWidth = Wasp.Width.Absolute(100)
        txtFileSize.Margins = New Wasp.Margin(5)
        Controls.Add(txtFileSize)

        txtFilePath = New Wasp.WebTextBox(BrowserWindow, Wasp.WebTextBox.TextboxType.SingleLine)
        txtFilePath.Label = "Original path:"
        txtFilePath.ReadOnly = True
        txtFilePath.Width = Wasp.Width.Absolute(500)
        txtFilePath.LabelWidth = Wasp.Width.Absolute(100)
        txtFilePath.Margins = New Wasp.Margin(5)
        Controls.Add(txtFilePath)

        txtItemLibraryID = New Wasp.WebTextBox(BrowserWindow, Wasp.WebTextBox.TextboxType.SingleLine)
        txtItemLibraryID.Label = "Item Library Id:"
        txtItemLibraryID.ReadOnly = True
        txtItemLibraryID.Width = Wasp.Width.Absolute(500)
        txtItemLibraryID.LabelWidth = Wasp.Width.Absolute(100)
        txtItemLibraryID.Margins = New Wasp.Margin(5)
        Controls.Add(txtItemLibraryID)
    End Sub

End Class
