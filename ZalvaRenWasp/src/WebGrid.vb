''' <summary>
''' A grid showing the rows of a DataStore (client type FilterGrid). The server keeps the store,
''' the column layout and the selection (as key-column values); changes to the bound store are
''' sent to the browser as calls: setStore [store, columnsConfig], addRow [row, index],
''' removeRow [key], updateRow [key, row], setRows [rows, sortColumn, sortOrder],
''' autosizeColumns [].
''' </summary>
Public Class WebGrid : Inherits WebControl

    Private mDataStore As DataStore
    Private mColumnsConfig As ColumnsConfig
    Private mMultiSelect As Boolean
    Private mDblClickMaskMessage As String = ""
    Private ReadOnly mSelectedKeys As New List(Of String)

    ''' <summary>
    ''' The user changed the selection.
    ''' </summary>
    Public Event SelectionChanged(sender As Object, e As EventArgs)
    ''' <summary>
    ''' The user pressed Ctrl+C in the grid.
    ''' </summary>
    Public Event KeyUp_Ctrl_C(sender As Object, e As EventArgs)
    ''' <summary>
    ''' The user pressed Ctrl+X in the grid.
    ''' </summary>
    Public Event KeyUp_Ctrl_X(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Creates an empty grid (an empty store without columns until SetStore).
    ''' </summary>
    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, "FilterGrid")
        mDataStore = New DataStore(New List(Of DataStoreColumn), "")
        mDataStore.Grid = Me
    End Sub

    ''' <summary>
    ''' Shows rStore (its columns laid out as rColumnsConfig says, when given) and clears the
    ''' selection. Later changes to rStore show in the grid; the grid records the user's column
    ''' changes in rColumnsConfig.
    ''' </summary>
    Public Sub SetStore(rStore As DataStore, Optional rColumnsConfig As ColumnsConfig = Nothing)
        If mDataStore IsNot Nothing AndAlso mDataStore.Grid Is Me Then mDataStore.Grid = Nothing
        mDataStore = rStore
        mDataStore.Grid = Me
        mColumnsConfig = rColumnsConfig
        mSelectedKeys.Clear()
        CallMethod("setStore", mDataStore, mColumnsConfig)
    End Sub

    ''' <summary>
    ''' The bound store.
    ''' </summary>
    Public ReadOnly Property DataStore As DataStore
        Get
            Return mDataStore
        End Get
    End Property

    ''' <summary>
    ''' True lets the user select several rows.
    ''' </summary>
    Public Property MultiSelect As Boolean
        Get
            Return mMultiSelect
        End Get
        Set(value As Boolean)
            mMultiSelect = value
            SetProperty("multiSelect", value)
        End Set
    End Property

    ''' <summary>
    ''' The selected rows in store order (a new list).
    ''' </summary>
    Public ReadOnly Property SelectedRows As List(Of DataStoreRow)
        Get
            Return mDataStore.GetRows.Where(Function(r) mSelectedKeys.Contains(r.Key)).ToList
        End Get
    End Property

    ''' <summary>
    ''' The key-column values of the selected rows (a new list).
    ''' </summary>
    Public ReadOnly Property SelectedKeys As List(Of String)
        Get
            Return New List(Of String)(mSelectedKeys)
        End Get
    End Property

    ''' <summary>
    ''' Text of the busy mask the browser shows after a double click until the reply; "" = none.
    ''' </summary>
    Public Property DblClickMaskMessage As String
        Get
            Return mDblClickMaskMessage
        End Get
        Set(value As String)
            mDblClickMaskMessage = If(value, "")
            SetProperty("dblClickMaskMessage", mDblClickMaskMessage)
        End Set
    End Property

    ''' <summary>
    ''' Sizes each visible column to its content.
    ''' </summary>
    Public Sub AutosizeColumns()
        CallMethod("autosizeColumns")
    End Sub

    ''' <summary>
    ''' Orders the store's rows by column rColumn (DataStore.Sort).
    ''' </summary>
    Public Sub Sort(rColumn As String, rOrder As SortOrder)
        mDataStore.Sort(rColumn, rOrder)
    End Sub

    ''' <summary>
    ''' Orders the store's rows by rColumn.
    ''' </summary>
    Public Sub Sort(rColumn As DataStoreColumn, rOrder As SortOrder)
        Sort(rColumn.Name, rOrder)
    End Sub

    ''' <summary>
    ''' Applies the store's last sort again (after rows were added); nothing when it was never
    ''' sorted.
    ''' </summary>
    Public Sub Sort()
        If mDataStore.SortColumn <> "" Then mDataStore.Sort(mDataStore.SortColumn, mDataStore.SortOrder)
    End Sub

    ''' <summary>
    ''' The store appended rRow at rIndex.
    ''' </summary>
    Friend Sub OnRowAdded(rRow As DataStoreRow, rIndex As Integer)
        CallMethod("addRow", rRow, rIndex)
    End Sub

    ''' <summary>
    ''' The store is removing rRow (still in the store, so its key is known).
    ''' </summary>
    Friend Sub OnRowRemoved(rRow As DataStoreRow)
        Dim strKey As String = rRow.Key
        If mDataStore.GetRow(strKey) Is Nothing Then mSelectedKeys.Remove(strKey)
        CallMethod("removeRow", strKey)
    End Sub

    ''' <summary>
    ''' A row of the store changed.
    ''' </summary>
    Friend Sub OnRowChanged(rRow As DataStoreRow)
        CallMethod("updateRow", rRow.Key, rRow)
    End Sub

    ''' <summary>
    ''' The store's row order changed (Sort); the selection stays.
    ''' </summary>
    Friend Sub OnStoreChanged()
        CallMethod("setRows", mDataStore.GetRows, mDataStore.SortColumn, mDataStore.SortOrder)
    End Sub

    ''' <summary>
    ''' Reads Selection_Changed (evtData: JSON array of the selected rows' keys) and raises
    ''' SelectionChanged; KeyUp_Ctrl_C / KeyUp_Ctrl_X (evtData "") and raises the matching event;
    ''' Grid_Columns_Changed (evtData: JSON array of {name, width, hidden} in display order) and
    ''' records it in the ColumnsConfig.
    ''' </summary>
    Protected Friend Overrides Sub HandleEvent(rEvent As EventType, rData As String)
        Select Case rEvent
            Case EventType.Selection_Changed
                mSelectedKeys.Clear()
                Dim lKeys As List(Of Object) = TryCast(Json.Decode(rData), List(Of Object))
                If lKeys IsNot Nothing Then
                    For Each lKey As Object In lKeys
                        Dim strKey As String = If(lKey Is Nothing, "", lKey.ToString)
                        If Not mSelectedKeys.Contains(strKey) AndAlso mDataStore.GetRow(strKey) IsNot Nothing Then mSelectedKeys.Add(strKey)
                    Next
                End If
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            Case EventType.KeyUp_Ctrl_C
                RaiseEvent KeyUp_Ctrl_C(Me, EventArgs.Empty)
            Case EventType.KeyUp_Ctrl_X
                RaiseEvent KeyUp_Ctrl_X(Me, EventArgs.Empty)
            Case EventType.Grid_Columns_Changed
                If mColumnsConfig Is Nothing Then mColumnsConfig = New ColumnsConfig
                mColumnsConfig.Load(Json.Decode(rData))
            Case Else
                MyBase.HandleEvent(rEvent, rData)
        End Select
    End Sub

End Class
