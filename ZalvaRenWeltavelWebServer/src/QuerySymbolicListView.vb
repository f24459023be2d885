Option Strict On
Option Explicit On
Option Infer Off

Imports Wasp = ZalvaRen.Wasp
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common
Imports System.Drawing

Public Class QuerySymbolicListView : Inherits WeltavelListView

    ''' <summary>
    ''' The collection as loaded, kept only so that IsSymbolicsChanged can compare it with
    ''' mzSymbolics.
    ''' </summary>
    Private mzOriginalSymbolics As QuerySymbolicCollection
    ''' <summary>
    ''' The working copy that create, edit and delete change, and that the Symbolics property
    ''' returns.
    ''' </summary>
    Private mzSymbolics As QuerySymbolicCollection
    ''' <summary>
    ''' The clone handed to the editor; it is held until the dialog closes so the close handler can
    ''' remove the old row by its name.
    ''' </summary>
    Private mEditedSymbolic As QuerySymbolic


    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow)

        InitializeComponent()

        ' Single selection means the context menu's Edit and Delete act on one symbolic at a time.
        Grid.MultiSelect = False
    End Sub

    Private Sub InitializeComponent()
    End Sub


#Region "List events"

    Public Event SymbolicSelected()
    Public Event NoSymbolicSelected()


#End Region


    Public Sub Load(ByVal rzSymbolics As QuerySymbolicCollection)
        Dim zCols As List(Of Wasp.DataStoreColumn)

        ' Setup a datastore
        '--------------------------------------------------------
        zCols = New List(Of Wasp.DataStoreColumn)
        ' These six columns must match, in order, the six strings that BuildRow adds for every
        ' row.
        zCols.Add(New Wasp.DataStoreColumn("Name"))
        zCols.Add(New Wasp.DataStoreColumn("Type"))
        zCols.Add(New Wasp.DataStoreColumn("User Prompt"))
        zCols.Add(New Wasp.DataStoreColumn("Item Type"))
        zCols.Add(New Wasp.DataStoreColumn("Context Menu?"))
        zCols.Add(New Wasp.DataStoreColumn("Where criteria"))

        SetFilterColumn("Name", "Symbolic")

        ' Load the list
        Me.mzOriginalSymbolics = rzSymbolics
        ' The grid is filled from the collection passed in, while later changes go only to the
        ' clone held in mzSymbolics.
        mzSymbolics = rzSymbolics.Clone
        LoadList(New Wasp.DataStore(zCols, "Name"), rzSymbolics)

    End Sub

    Private Sub LoadList(ByVal rStore As Wasp.DataStore,
                         ByVal rzSymbolics As QuerySymbolicCollection)
        Dim zSymbolic As QuerySymbolic

        ' A Nothing collection leaves the store empty; it is still sorted and bound to the grid.
        If rzSymbolics IsNot Nothing Then
            For Each zSymbolic In rzSymbolics
                rStore.AddRow(BuildRow(rStore.GetColumns, zSymbolic))
            Next
        End If

        rStore.Sort("Name", Wasp.SortOrder.ASC)
        Grid.SetStore(rStore)

    End Sub


    ''' <summary>
    ''' Always yields six cells. Name, type description and prompt (cut to 100 characters) come
    ''' first. For ItemID and UserLinkedList symbolics, the item type name follows, or the raw type
    ''' id when the cache lacks it, then the context-menu flag and the where condition cut to 100.
    ''' Any other type gets three blanks.
    ''' </summary>
    Private Function BuildRow(ByVal rCols As IReadOnlyList(Of DataStoreColumn),
                            ByVal rzSymbolic As QuerySymbolic) As DataStoreRow
        Dim zStrings As New List(Of String)

        zStrings.Add(rzSymbolic.Name)
        zStrings.Add(rzSymbolic.Type.GetDescription)

        zStrings.Add(rzSymbolic.UserPrompt.TruncateWithEllipses(100))

        If rzSymbolic.Type = QuerySymbolic.SymbolicType.ItemID OrElse rzSymbolic.Type = QuerySymbolic.SymbolicType.UserLinkedList Then
            If Globals.gzSession.Cache.CITypes.Exists(rzSymbolic.GetItemTypeId) Then
                zStrings.Add(Globals.gzSession.Cache.CITypes.Item(rzSymbolic.GetItemTypeId).Name)
            Else
                zStrings.Add(rzSymbolic.GetItemTypeId)
            End If
            zStrings.Add(CStr(rzSymbolic.IsContextMenuEnabled))
            zStrings.Add(rzSymbolic.WhereCondition.TruncateWithEllipses(100))
        Else
            zStrings.Add("")
            zStrings.Add("")
            zStrings.Add("")
        End If


        Dim zRow As New DataStoreRow(zStrings.ToArray)
        ' The Tag lets the context menu recover the symbolic from a selected row.
        zRow.Tag = rzSymbolic

        BuildRow = zRow


    End Function

    Private Sub UserListView_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Grid.SelectionChanged
        Try
            ' No selected rows raises NoSymbolicSelected, and any other count raises
            ' SymbolicSelected. An exception is shown in a modal error form rather than
            ' propagated.
            Select Case Me.Grid.SelectedRows.Count
                Case 0 : RaiseEvent NoSymbolicSelected()
                Case Else
                    RaiseEvent SymbolicSelected()
            End Select
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    Friend Sub CreateSymbolic()

        ' Nothing as the symbolic opens the editor for a new entry. It also receives the current
        ' keys of the working collection.
        Form_QuerySymbolicEditor.DisplayModal(Me.BrowserWindow, Nothing, Me.mzSymbolics.KeyList, AddressOf Create_QuerySymbolicEditor_Closed)

    End Sub

    Public Sub Create_QuerySymbolicEditor_Closed(ByVal rResult As Wasp.DialogResult,
                                                 ByVal rSymbolic As QuerySymbolic)

        ' Only an OK result adds anything; any other result leaves the grid and collection as they
        ' were.
        If rResult = Wasp.DialogResult.OK Then
            Me.AddSymbolic(rSymbolic)
        End If

    End Sub

    Private Sub AddSymbolic(ByVal rzNewSymbolic As QuerySymbolic)

        ' The row is built with the grid's existing columns, so it has the same six cells as the
        ' loaded rows.
        AddItem(BuildRow(Me.Grid.DataStore.GetColumns, rzNewSymbolic))
        Me.mzSymbolics.Add(rzNewSymbolic)

    End Sub
    Friend Sub DeleteSymbolic(ByVal rzSymbolic As QuerySymbolic)

        ' The grid row and the collection entry are both removed by the symbolic's name.
        RemoveItem(rzSymbolic.Name)
        Me.mzSymbolics.Remove(rzSymbolic.Name)

    End Sub


    Friend Sub EditSymbolic(ByVal rzSymbolic As QuerySymbolic)

        ' The editor gets a clone; on a non-OK close nothing in the grid or collection is changed.
        Me.mEditedSymbolic = rzSymbolic.Clone
        Form_QuerySymbolicEditor.DisplayModal(Me.BrowserWindow, Me.mEditedSymbolic, Me.mzSymbolics.KeyList, AddressOf Edit_QuerySymbolicEditor_Closed)

    End Sub

    Public Sub Edit_QuerySymbolicEditor_Closed(ByVal rResult As Wasp.DialogResult,
                                               ByVal rSymbolic As QuerySymbolic)
        If rResult <> Wasp.DialogResult.OK Then Return

        ' An edit is applied as a removal followed by an add, so the row is rebuilt from the
        ' returned symbolic.
        DeleteSymbolic(Me.mEditedSymbolic)
        AddSymbolic(rSymbolic)
        Me.mEditedSymbolic = Nothing

    End Sub


    Public ReadOnly Property Symbolics As QuerySymbolicCollection
        Get
            Return Me.mzSymbolics
        End Get
    End Property

    Public Function IsSymbolicsChanged() As Boolean

        ' Compares the loaded collection with the working one; Load must run first so both are
        ' set.
        Return mzOriginalSymbolics.IsChanged(Me.mzSymbolics)

    End Function

End Class
