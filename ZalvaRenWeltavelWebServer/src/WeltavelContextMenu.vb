' Builds a web context menu that keeps one bold default item and appends entries that depend on
' the current selection. DefaultAction stores the selection in SelectedItems and clicks the
' default item. AddCustomItemsToMenu reads SelectedItems and adds query, plug-in and template
' items, so SelectedItems must be set before it runs. ClearMenu hides items and their submenus
' without removing them. The session is taken from gzSession when the menu is created.
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common

Imports ZalvaRen.Weltavel.UI

Public Class WeltavelContextMenu
    Inherits WebContextMenu

    ''' <summary>
    ''' Selection shared between DefaultAction and AddCustomItemsToMenu; AddCustomItemsToMenu reads
    ''' its Count without a null check, so it must be assigned first.
    ''' </summary>
    Public SelectedItems As ArrayList

    ''' <summary>
    ''' An index into Items; -1 means no default item.
    ''' </summary>
    Private mintDefaultItem As Integer = -1
    Public Property DefaultItem() As Integer
        Get
            Return mintDefaultItem
        End Get
        Set(value As Integer)
            ' Setting the current value again changes nothing.
            If mintDefaultItem = value Then Exit Property
            ' Keeps at most one item bold: moving the default from 2 to 5 un-bolds item 2, then
            ' bolds item 5. Any value of 0 or more must be a valid index into Items.
            If mintDefaultItem >= 0 Then CType(Items(mintDefaultItem), WebMenuItem).Bold = False
            mintDefaultItem = value
            If mintDefaultItem >= 0 Then CType(Items(mintDefaultItem), WebMenuItem).Bold = True
        End Set
    End Property


    ''' <summary>
    ''' Captured once at construction, so later changes to gzSession are not seen here.
    ''' </summary>
    Private mSession As ZalvaRen.Weltavel.UI.Session = gzSession
    Public ReadOnly Property Session() As ZalvaRen.Weltavel.UI.Session
        Get
            Return mSession
        End Get
    End Property

    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow)
    End Sub

    Public Sub DefaultAction(ByVal rzSelectedItems As ArrayList, ByRef rblnHandled As Boolean)
        ' With no default item, rblnHandled is left untouched.
        If DefaultItem < 0 Then Exit Sub
        SelectedItems = rzSelectedItems
        With CType(Items(DefaultItem), WebMenuItem)
            ' Forces the default item visible for the click, then restores its previous
            ' visibility, so the default action works even when the item is hidden.
            Dim blnVisible = .Visible
            .Visible = True
            .PerformClick()
            .Visible = blnVisible
        End With
        rblnHandled = True
    End Sub

    ''' <summary>
    ''' Checks only top-level items; items inside submenus are not inspected.
    ''' </summary>
    Public Overloads Function HasVisibleItems() As Boolean
        For Each oMenuItem In Items
            If oMenuItem.Visible Then Return True
        Next
        Return False
    End Function

    Public Overloads Sub ClearMenu()
        ClearMenu(Me)
    End Sub

    Public Overloads Sub ClearMenu(ByVal rMenu As WebContextMenu)
        ' Hides the items rather than removing them, clearing each submenu before hiding its
        ' parent item.
        For idx As Integer = rMenu.Items.Count - 1 To 0 Step -1
            Dim oMenuItem As WebMenuComponent = rMenu.Items(idx)
            If TypeOf oMenuItem Is WebMenuItem Then
                With CType(oMenuItem, WebMenuItem)
                    If .SubMenu IsNot Nothing Then ClearMenu(.SubMenu)
                End With
            End If
            oMenuItem.Visible = False
        Next
    End Sub

    Protected Function AddCustomItemsToMenu() As Boolean

        ' An empty selection adds nothing and returns False.
        If SelectedItems.Count = 0 Then Return False

        ' Selected entries that are not WeltavelObjects are ignored.
        Dim oSelectedWeltavelObjects As New WeltavelObjects
        For Each oItem In SelectedItems
            If TypeOf oItem Is WeltavelObject Then
                oSelectedWeltavelObjects.Add(CType(oItem, WeltavelObject))
            End If
        Next
        If oSelectedWeltavelObjects.Count = 0 Then Return False

        Dim blnItemAdded As Boolean = False

        ' Finds whether every selected object is a CIObject and all share one ObjType. Two
        ' CIVersion objects give True and CIVersion; one CIVersion plus one other type gives
        ' False.
        Dim blnAllCIObjects = True
        Dim lngSelectedType As CIObject.CIObjectType = CIObject.CIObjectType.None
        For Each oCSelectedObject As WeltavelObject In oSelectedWeltavelObjects
            If Not (TypeOf oCSelectedObject Is CIObject) Then
                blnAllCIObjects = False
                Exit For
            End If
            Dim oSelectedObject As CIObject = oCSelectedObject
            If lngSelectedType = CIObject.CIObjectType.None Then
                lngSelectedType = oSelectedObject.ObjType
            Else
                If lngSelectedType <> oSelectedObject.ObjType Then
                    blnAllCIObjects = False
                    Exit For
                End If
            End If
        Next

        '*** Check for User Queries 
        '- Only if all items are CIObjects

        If blnAllCIObjects Then

            ' Each user query symbolic that passes every check below adds its own menu item, so
            ' one query can add several.
            For Each oSelectedPublishableItem As PublishableItem In GetDesktop(BrowserWindow).PublishableItems
                If TypeOf oSelectedPublishableItem Is UserQuery Then
                    Dim oSelectedUserQuery As UserQuery = oSelectedPublishableItem

                    For Each oQuerySymbolic As QuerySymbolic In oSelectedUserQuery.Symbolics
                        If oQuerySymbolic.Type <> QuerySymbolic.SymbolicType.ItemID AndAlso
                        oQuerySymbolic.Type <> QuerySymbolic.SymbolicType.UserLinkedList Then
                            Continue For
                        End If

                        '* Check command context
                        If Not oQuerySymbolic.IsContextMenuEnabled Then Continue For

                        '* Quick check - TemplateBased symbolic cannot be accessed with multiselection, so exclude if more than 1 selected
                        If oQuerySymbolic.Type = QuerySymbolic.SymbolicType.ItemID AndAlso oSelectedWeltavelObjects.Count > 1 Then
                            Continue For
                        End If

                        '* Check if available only for versions
                        '* If so, check if selClass is version type

                        If oQuerySymbolic.IsSelectVersion AndAlso lngSelectedType <> CIObject.CIObjectType.CIVersion Then Continue For
                        ' Version-only symbolics need a CIVersion selection, and all other
                        ' symbolics need a non-version selection.
                        If Not oQuerySymbolic.IsSelectVersion AndAlso lngSelectedType = CIObject.CIObjectType.CIVersion Then Continue For

                        Dim blnValid = True

                        For Each oCSelectedObject As WeltavelObject In oSelectedWeltavelObjects
                            ' The cast holds because this code runs only when every selected
                            ' object is a CIObject.
                            Dim oSelectedObject As CIObject = oCSelectedObject
                            ' The symbolic's item type must be among the ancestors of each
                            ' selected object's CI type; a single mismatch drops the item.
                            If Not gzSession.Cache.CITypes.GetAncestors(oSelectedObject.CIType).Contains(oQuerySymbolic.GetItemTypeId()) Then
                                blnValid = False
                                Exit For
                            End If
                        Next

                        If blnValid Then

                            Me.Items.Add(New MenuItem_Query(BrowserWindow, oSelectedUserQuery, oQuerySymbolic))
                            blnItemAdded = True

                        End If

                    Next

                End If

            Next

        End If

        '*** Check for Plug-Ins
        For Each oPlugIn In gzPlugInManager.PlugIns.Values
            If TypeOf oPlugIn Is WeltavelWebPlugInObjectAction Then
                Dim oObjectAction As WeltavelWebPlugInObjectAction = oPlugIn
                ' A failing plug-in shows a modal error, and the loop then goes on to the next
                ' plug-in.
                Try
                    If oObjectAction.IsSupporting(gzSession.User, gzSession.MemberPrivileges, oSelectedWeltavelObjects) Then
                        Items.Add(New MenuItem_PlugIn(BrowserWindow, oObjectAction, oObjectAction.GetMaskMessage, ""))
                        blnItemAdded = True
                    End If
                Catch ex As Exception
                    Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelWebGuiError.CWG001(oObjectAction, ex))
                End Try
            End If
        Next

        ' Templates are checked without exception handling, so an error here leaves the function.
        For Each oTemplate As WeltavelWebTemplate In gzPlugInManager.Templates
            If oTemplate.IsSupporting(oSelectedWeltavelObjects) Then
                Dim oMenuItem As New MenuItem_Template(BrowserWindow, oTemplate)
                Items.Add(oMenuItem)
                blnItemAdded = True
            End If
        Next

        ' True if a query, plug-in or template item was added.
        Return blnItemAdded

    End Function

End Class
