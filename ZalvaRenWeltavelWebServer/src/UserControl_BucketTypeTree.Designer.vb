Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp


Partial Class UserControl_BucketTypeTree
Inherits ZalvaRen.Wasp.WebPanel

  Private Enum ImageListEntries
	Bucket
	ItemType
	Filter
	NoFilter
  End Enum


  Friend WithEvents BucketTypeTree As ZalvaRen.Wasp.WebTree
  Friend WithEvents TreeFilter As ZalvaRen.Wasp.WebTreeFilter
  Friend WithEvents FilterToolStrip As ZalvaRen.Wasp.WebToolbar
  Friend WithEvents cmdExpandAll As ZalvaRen.Wasp.WebButton
  Friend WithEvents cmdCollapseAll As ZalvaRen.Wasp.WebButton

  Private Sub InitializeComponent()

    Me.UI = "panel-red"

    FilterToolStrip = New ZalvaRen.Wasp.WebToolbar(Me.BrowserWindow, ZalvaRen.Wasp.LayoutType.hbox)
    FilterToolStrip.Dock = ZalvaRen.Wasp.DockArea.Top
    FilterToolStrip.UI = "toolbar-grey"
    Controls.Add(FilterToolStrip)

    TreeFilter = New ZalvaRen.Wasp.WebTreeFilter(Me.BrowserWindow)
    TreeFilter.Flex = 1
    FilterToolStrip.Controls.Add(TreeFilter)

    cmdExpandAll = New ZalvaRen.Wasp.WebButton(Me.BrowserWindow, Nothing)
    cmdExpandAll.IconCls = "weltavel-icon-treeExpand"
    cmdExpandAll.ToolTipText = "Expand all buckets"
    cmdExpandAll.UI = "toolbar-grey-button"
    FilterToolStrip.Controls.Add(cmdExpandAll)


    cmdCollapseAll = New ZalvaRen.Wasp.WebButton(Me.BrowserWindow, Nothing)
    cmdCollapseAll.IconCls = "weltavel-icon-treeCollapse"
    cmdCollapseAll.ToolTipText = "Collapse all buckets"
    cmdCollapseAll.UI = "toolbar-grey-button"
    FilterToolStrip.Controls.Add(cmdCollapseAll)

    BucketTypeTree = New ZalvaRen.Wasp.WebTree(Me.BrowserWindow, "")
    BucketTypeTree.BackColour = Theme.GetThemeColor(Theme.ThemeElement.LightBackground)
    BucketTypeTree.UI = "gridtree-buckets"
    BucketTypeTree.Width = ZalvaRen.Wasp.Width.Percentage(100)
    BucketTypeTree.Flex = 1
    BucketTypeTree.FilterControl = TreeFilter
    Controls.Add(BucketTypeTree)

  End Sub

End Class
