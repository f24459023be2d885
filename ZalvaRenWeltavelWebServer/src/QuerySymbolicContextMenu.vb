Option Strict On
Option Explicit On
Option Infer Off

Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp
Imports System.Drawing

Public Class QuerySymbolicContextMenu : Inherits WeltavelObjectListViewContextMenu

    ''' <summary>
    ''' Each value is used as an index into Items, so the order here must match the order in which
    ''' the constructor adds the menu entries (Edit 0, Delete 1, separator 2, New 3).
    ''' </summary>
    Enum MenuItemEntry
        ITEM_EDIT
        ITEM_DELETE
        ITEM_NEW_SEP
        ITEM_NEW
    End Enum

    Private mzSymbolicListView As QuerySymbolicListView

    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow,
                            ByVal rzSymbolicListView As QuerySymbolicListView)
        MyBase.New(rBrowserWindow)
        Me.mzSymbolicListView = rzSymbolicListView

        Items.Add(New WebMenuItem(BrowserWindow, "Edit", False, AddressOf Edit_Clicked, "", "weltavel-icon-actionEdit", ""))
        Items.Add(New WebMenuItem(BrowserWindow, "Delete", False, AddressOf Delete_Clicked, "", "weltavel-icon-actionDelete", ""))
        Items.Add(New WebMenuSeparator(BrowserWindow))
        Items.Add(New WebMenuItem(BrowserWindow, "New Symbolic", False, AddressOf Create_Clicked, "", "weltavel-icon-actionAdd", ""))

        ' Picks the entry at index 0 (Edit) as the menu's default action.
        Me.DefaultItem = MenuItemEntry.ITEM_EDIT

    End Sub

    Public Overrides Sub BuildMenu(ByVal rzSelectedItems As List(Of DataStoreRow))
        Dim zTreeRowItem As DataStoreRow

        ClearMenu()
        ' After ClearMenu, New Symbolic is shown for any selection, including none. Edit, Delete
        ' and the separator appear only when at least one row is selected.
        Items(MenuItemEntry.ITEM_NEW).Visible = True

        If rzSelectedItems.Count > 0 Then
            Items(MenuItemEntry.ITEM_EDIT).Visible = True
            Items(MenuItemEntry.ITEM_DELETE).Visible = True
            Items(MenuItemEntry.ITEM_NEW_SEP).Visible = True
        End If

        ' Rebuilt on every BuildMenu call. Each row's Tag must hold a QuerySymbolic, as
        ' QuerySymbolicListView.BuildRow sets it, or CType throws.
        SelectedItems = New ArrayList
        For Each zTreeRowItem In rzSelectedItems
            SelectedItems.Add(CType(zTreeRowItem.Tag, QuerySymbolic))
        Next

    End Sub

    Private Sub Create_Clicked(ByVal sender As Object, ByVal e As EventArgs)

        mzSymbolicListView.CreateSymbolic()

    End Sub

    Private Sub Edit_Clicked(ByVal sender As Object, ByVal e As EventArgs)
        Dim zSymbolic As QuerySymbolic

        ' The list view turns multi-select off, so this loop normally runs once.
        For Each zSymbolic In SelectedItems
            mzSymbolicListView.EditSymbolic(zSymbolic)
        Next

    End Sub

    Private Sub Delete_Clicked(ByVal sender As Object, ByVal e As EventArgs)
        Dim zSymbolic As QuerySymbolic

        ' DeleteSymbolic removes the symbolic by name from both the grid and the working
        ' collection.
        For Each zSymbolic In SelectedItems
            mzSymbolicListView.DeleteSymbolic(zSymbolic)
        Next

    End Sub

End Class
