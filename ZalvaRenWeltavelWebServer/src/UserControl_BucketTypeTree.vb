' Shows as a tree the buckets the session user may view, each with child nodes for the viewable,
' creatable item types it allows, and raises CITypeSelected with the bucket and type when a type
' node is selected. BuildTree fills the tree from the session cache on construction. UpdateHandler
' then keeps it in step with created, changed and deleted objects whose IDs start with "BKT:" or
' "TYP:", re-sorting after it adds or renames type nodes. Bucket nodes keep their Bucket in Tag
' and type nodes their ItemType, and the selection and update code casts these back. The
' ContextMenu property hooks the menu so it is built for the clicked node.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp


Partial Public Class UserControl_BucketTypeTree
	Inherits WebPanel
	Implements IUpdateHandler


	Public Event CITypeSelected(ByVal rzCIBucket As Bucket, ByVal rzCIType As ItemType)


	Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
		MyBase.New(rBrowserWindow, LayoutType.vbox)

    InitializeComponent()
    Initialize()

  End Sub


    Public Sub Initialize()

        BuildTree()

    End Sub


  ''' <summary>
  ''' Rebuilds from scratch by clearing the tree first. A bucket node is attached only after at
  ''' least one of its types qualifies, so buckets without a viewable, creatable type never appear.
  ''' </summary>
  Private Sub BuildTree()

    Dim lzBucket As Bucket
    Dim lzBucketNode As WebTreeNode
    Dim lzType As ItemType
    Dim lblnTypeAdded As Boolean

    BucketTypeTree.Clear()

    For Each lzBucket In Globals.gzSession.Cache.Buckets
      If Globals.gzSession.ReadPermittedBucketsAndItemTypes.IsUserAllowedToViewBucket(lzBucket.ObjectID) Then
        lzBucketNode = New WebTreeNode(lzBucket.ObjectID, lzBucket.Name, False, False, "", "")
        lzBucketNode.Tag = lzBucket
        lblnTypeAdded = False
        For Each lstrTypeID As String In lzBucket.ValidItemTypes
          If Globals.gzSession.ReadPermittedBucketsAndItemTypes.IsUserAllowedToViewItemType(lstrTypeID) Then
            lzType = Globals.gzSession.Cache.CITypes(lstrTypeID)

            If lzType.IsCreatable Then
              lzBucketNode.AddChild(GetNodeForItemType(lzBucket, lzType))
              lblnTypeAdded = True
            End If

          End If
        Next
        If lblnTypeAdded Then
          BucketTypeTree.RootNode.AddChild(lzBucketNode)
        End If
      End If
    Next

    BucketTypeTree.Sort(ZalvaRen.Wasp.SortOrder.ASC)

    If BucketTypeTree.RootNode.Nodes.Count = 1 Then
      'If this user only has access to one bucket, expand it automatically.
      BucketTypeTree.RootNode.Nodes.Item(0).Expand()
    End If

  End Sub


  ''' <summary>
  ''' Only type nodes raise the event, and the bucket comes from the parent's Tag, which is a Bucket
  ''' because type nodes are only added under bucket nodes. Selecting a bucket node does nothing,
  ''' and any exception goes to the modal error display.
  ''' </summary>
  Private Sub tvwBucketsTypes_AfterSelect(ByVal sender As Object, ByVal e As System.EventArgs) Handles BucketTypeTree.NodeSelected

    Try
      If BucketTypeTree.SelectedNode Is Nothing Then Exit Sub
      If TypeOf BucketTypeTree.SelectedNode.Tag Is ItemType Then
        RaiseEvent CITypeSelected(CType(BucketTypeTree.SelectedNode.Parent.Tag, Bucket), CType(BucketTypeTree.SelectedNode.Tag, ItemType))
      End If
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
    End Try

  End Sub


  ''' <summary>
  ''' Assigning a menu hooks ContextMenuPopup to its Before_Dropdown event, and assigning Nothing
  ''' unhooks it from the menu currently set.
  ''' </summary>
  Public Property ContextMenu As WeltavelTreeViewContextMenu
    Get
      Return CType(BucketTypeTree.NodeContextMenu, WeltavelTreeViewContextMenu)
    End Get
    Set(ByVal value As WeltavelTreeViewContextMenu)
      If value Is Nothing Then
        If BucketTypeTree.NodeContextMenu IsNot Nothing Then
          RemoveHandler BucketTypeTree.NodeContextMenu.Before_Dropdown, AddressOf ContextMenuPopup
        End If
      Else
        AddHandler value.Before_Dropdown, AddressOf ContextMenuPopup
      End If

      BucketTypeTree.NodeContextMenu = value
    End Set
  End Property

  ''' <summary>
  ''' Cancels the dropdown when the clicked ID matches no node. Otherwise the menu builds its items
  ''' for that node and is cancelled when none are visible, so an empty menu is never shown.
  ''' </summary>
  Private Sub ContextMenuPopup(sender As Object, e As ZalvaRen.Wasp.BeforeDropdownEventArgs)
    Dim lzManagingItemNode As WebTreeNode

    lzManagingItemNode = BucketTypeTree.FindNode(e.SelectedId)
    If lzManagingItemNode Is Nothing Then
      e.Cancel = True
      Exit Sub
    End If
    Me.ContextMenu.BuildMenu(lzManagingItemNode)

    e.Cancel = Not Me.ContextMenu.HasVisibleItems()
  End Sub


  ''' <summary>
  ''' Create is handled only for buckets, so a "TYP:" create changes nothing here. For other actions
  ''' the bucket level is walked: a bucket ID is matched against the bucket node itself, and a type
  ''' ID against every bucket's children.
  ''' </summary>
  Public Sub UpdateHandler(ByVal reAction As Common.ObjectAction, ByVal rstrObjID As String, ByVal rzWeltavelObject As Common.WeltavelObject) Implements IUpdateHandler.UpdateHandler

    Dim lblnTreeSortRequired As Boolean = False
    Dim lzBucket As Bucket
    Dim lzItemType As ItemType
    Dim lzBucketNode As WebTreeNode
    Dim lblnAddType As Boolean
    Dim lzChildNode As WebTreeNode

    If Not (rstrObjID.StartsWith("BKT:") OrElse rstrObjID.StartsWith("TYP:")) Then Exit Sub

    Try

      If reAction = Common.ObjectAction.Create Then
        If rstrObjID.StartsWith("BKT:") Then
          If Not Globals.gzSession.ReadPermittedBucketsAndItemTypes.IsUserAllowedToViewBucket(rstrObjID) Then
            Exit Sub
          End If

          lzBucket = CType(rzWeltavelObject, Bucket)

          lzBucketNode = New WebTreeNode(lzBucket.ObjectID, lzBucket.Name, False, False, "", "")
          lzBucketNode.Tag = lzBucket

          ' As in BuildTree: only creatable types, and the bucket only if it gets one.
          For Each lstrTypeID As String In lzBucket.ValidItemTypes
            If Globals.gzSession.ReadPermittedBucketsAndItemTypes.IsUserAllowedToViewItemType(lstrTypeID) Then
              lzItemType = CType(Globals.gzSession.Cache.CITypes(lstrTypeID), ItemType)
              If lzItemType.IsCreatable Then lzBucketNode.AddChild(GetNodeForItemType(lzBucket, lzItemType))
            End If
          Next
          If lzBucketNode.Nodes.Count > 0 Then
            BucketTypeTree.RootNode.AddChild(lzBucketNode)
            lblnTreeSortRequired = True
          End If
        End If

      Else
        'We only need to search the first level - the buckets are the root nodes
        For Each lzBucketNode In BucketTypeTree.RootNode.Nodes
          If rstrObjID.StartsWith("BKT:") Then
            If CType(lzBucketNode.Tag, Bucket).ObjectID = rstrObjID Then
              'Found the correct bucket node. If updating, see if we have any child nodes to delete/add/update

              If reAction = Common.ObjectAction.Delete Then
                ' Removing the bucket node also drops its type nodes, and the Finally block still
                ' runs on this exit.
                lzBucketNode.RemoveFromTree()
                Exit Sub
              End If

              lzBucket = CType(rzWeltavelObject, Bucket)
              ' A rename alone does not set the sort flag, so the bucket is re-sorted only if a
              ' type is added below.
              lzBucketNode.Text = lzBucket.Name
              lzBucketNode.Tag = lzBucket

              'If child nodes have been deleted, remove them from the tree
              For index As Integer = lzBucketNode.Nodes.Count - 1 To 0 Step -1
                lzItemType = CType(lzBucketNode.Nodes(index).Tag, ItemType)
                If Not lzBucket.ValidItemTypes.Contains(lzItemType.ObjectID) Then
                  lzBucketNode.Nodes(index).RemoveFromTree()
                End If
              Next

              'If child nodes have been added, add them to the tree
              For Each lstrTypeID As String In lzBucket.ValidItemTypes
                If Globals.gzSession.ReadPermittedBucketsAndItemTypes.IsUserAllowedToViewItemType(lstrTypeID) Then
                  lblnAddType = True
                  ' Searches the existing children by type ID, so only missing types are added and
                  ' each type keeps one node per bucket.
                  For Each lzChildNode In lzBucketNode.Nodes
                    If CType(lzChildNode.Tag, ItemType).ObjectID = lstrTypeID Then
                      'Node for type already present in tree.
                      lblnAddType = False
                      Exit For
                    End If
                  Next

                  lzItemType = CType(Globals.gzSession.Cache.CITypes(lstrTypeID), ItemType)
                  If lblnAddType AndAlso lzItemType.IsCreatable Then
                    lzBucketNode.AddChild(GetNodeForItemType(lzBucket, lzItemType))
                    lblnTreeSortRequired = True
                  End If

                End If

              Next

              ' The matching bucket was found and handled, so the walk of the remaining buckets
              ' ends here.
              Exit Sub

            End If
          Else

            ' A type may sit under several buckets, so every bucket's children are searched, and
            ' each match is renamed or removed.
            For Each lzChildNode In lzBucketNode.Nodes
              If CType(lzChildNode.Tag, ItemType).ObjectID = rstrObjID Then
                'Found the correct node

                If reAction = Common.ObjectAction.Delete Then
                  ' A type has one node per bucket, and removing it changes the list being walked.
                  lzChildNode.RemoveFromTree()
                  Exit For
                Else
                  lzItemType = CType(rzWeltavelObject, ItemType)
                  lzChildNode.Text = lzItemType.Name
                  lzChildNode.Tag = lzItemType
                  lblnTreeSortRequired = True
                End If
              End If
            Next

          End If

        Next
      End If


    Finally
      ' Runs on every exit, including the Exit Sub calls and exceptions, so nodes added before a
      ' failure are still sorted. Exceptions still reach the caller because there is no Catch.
      If lblnTreeSortRequired Then BucketTypeTree.Sort(ZalvaRen.Wasp.SortOrder.ASC)
    End Try


  End Sub

  Private Function GetNodeForItemType(rBucket As Bucket, rType As ItemType) As WebTreeNode

    Dim lzTypeNode As WebTreeNode

    ' The node ID joins bucket and type IDs, so bucket "BKT:1" and type "TYP:7" give
    ' "BKT:1/TYP:7", which stays unique when the same type is listed under several buckets.
    ' Versionable types get the version icon.
    lzTypeNode = New WebTreeNode(rBucket.ObjectID & "/" & rType.ObjectID, rType.Name, True, False, "", If(rType.IsVersionable, "weltavel-icon-itemVersion", "weltavel-icon-item"))
    lzTypeNode.Tag = rType

    ' The fetching message is set only for types that allow listing.
    If rType.IsListAllowed Then
      lzTypeNode.MaskMessage = "Fetching item list..."
    End If

    Return lzTypeNode

  End Function


  ''' <summary>
  ''' Expands only the bucket level, and any error goes to the modal error display.
  ''' </summary>
  Private Sub cmdExpandAll_Click(sender As Object, e As EventArgs) Handles cmdExpandAll.Clicked

    Try
      For Each lzBucketNode As WebTreeNode In BucketTypeTree.RootNode.Nodes
        lzBucketNode.Expand()
      Next
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, ZalvaRen.Weltavel.Common.WeltavelError.CIM001(ex))
    End Try

  End Sub

  ''' <summary>
  ''' Collapses only the bucket level, handling errors the same way as expanding.
  ''' </summary>
  Private Sub cmdCollapseAll_Click(sender As Object, e As EventArgs) Handles cmdCollapseAll.Clicked

    Try
      For Each lzBucketNode As WebTreeNode In BucketTypeTree.RootNode.Nodes
        lzBucketNode.Collapse()
      Next
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, ZalvaRen.Weltavel.Common.WeltavelError.CIM001(ex))
    End Try

  End Sub

End Class
