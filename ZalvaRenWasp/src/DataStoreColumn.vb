Imports System.Data

''' <summary>
''' One column of a DataStore: its name (the value callers address it by), header text, type and
''' how the grid shows it. A value sent to the browser as part of the store.
''' </summary>
Public Class DataStoreColumn : Implements IClientValue

    Private ReadOnly mName As String
    Private ReadOnly mType As DataStoreColumnType
    Private ReadOnly mHeaderText As String
    Private ReadOnly mWidth As Integer
    Private ReadOnly mSortable As Boolean
    Private ReadOnly mResizable As Boolean
    Private ReadOnly mHideable As Boolean
    Private ReadOnly mHidden As Boolean
    Private ReadOnly mHasImage As Boolean
    Private ReadOnly mFlex As Integer

    ''' <summary>
    ''' Creates a column.
    ''' </summary>
    ''' <param name="rName">Column name (also the header when rHeaderText is "").</param>
    ''' <param name="rType">Type of the (string) values, used to sort and export them.</param>
    ''' <param name="rHeaderText">Header text; "" shows rName.</param>
    ''' <param name="rWidth">Width in pixels; 0 sizes the column to its content.</param>
    ''' <param name="rSortable">The user may sort by the column.</param>
    ''' <param name="rResizable">The user may resize the column.</param>
    ''' <param name="rHideable">The user may hide the column.</param>
    ''' <param name="rHidden">The column is not shown (key columns).</param>
    ''' <param name="rHasImage">The cells show an image (rows are made taller).</param>
    ''' <param name="rFlex">Share of the spare width the column takes; 0 = none.</param>
    Public Sub New(rName As String, Optional rType As DataStoreColumnType = DataStoreColumnType.String, Optional rHeaderText As String = "", Optional rWidth As Integer = 0, Optional rSortable As Boolean = True, Optional rResizable As Boolean = True, Optional rHideable As Boolean = True, Optional rHidden As Boolean = False, Optional rHasImage As Boolean = False, Optional rFlex As Integer = 0)
        mName = rName
        mType = rType
        mHeaderText = If(rHeaderText, "")
        mWidth = rWidth
        mSortable = rSortable
        mResizable = rResizable
        mHideable = rHideable
        mHidden = rHidden
        mHasImage = rHasImage
        mFlex = rFlex
    End Sub

    ''' <summary>
    ''' Creates a String column with a header text.
    ''' </summary>
    Public Sub New(rName As String, rHeaderText As String)
        Me.New(rName, DataStoreColumnType.String, rHeaderText)
    End Sub

    ''' <summary>
    ''' Creates a column from a System.Data column: its ColumnName, Caption and a type matching
    ''' its DataType.
    ''' </summary>
    Public Sub New(rColumn As DataColumn)
        Me.New(rColumn.ColumnName, GetColumnType(rColumn.DataType), rColumn.Caption)
    End Sub

    ''' <summary>
    ''' The column name.
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Return mName
        End Get
    End Property

    ''' <summary>
    ''' The header shown: the header text given, or the name when none was given.
    ''' </summary>
    Public ReadOnly Property HeaderText As String
        Get
            Return If(mHeaderText = "", mName, mHeaderText)
        End Get
    End Property

    ''' <summary>
    ''' Type of the column's values.
    ''' </summary>
    Public ReadOnly Property Type As DataStoreColumnType
        Get
            Return mType
        End Get
    End Property

    ''' <summary>
    ''' True for columns created hidden (key columns); ColumnsConfig may hide others.
    ''' </summary>
    Friend ReadOnly Property Hidden As Boolean
        Get
            Return mHidden
        End Get
    End Property

    ''' <summary>
    ''' Width in pixels; 0 = sized to content.
    ''' </summary>
    Friend ReadOnly Property Width As Integer
        Get
            Return mWidth
        End Get
    End Property

    ''' <summary>
    ''' The DataStoreColumnType for values of rType: whole numbers Integer, other numbers Float,
    ''' Boolean, DateTime (Date for nothing else), everything else String.
    ''' </summary>
    Friend Shared Function GetColumnType(rType As Type) As DataStoreColumnType
        Select Case System.Type.GetTypeCode(rType)
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64
                Return DataStoreColumnType.Integer
            Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                Return DataStoreColumnType.Float
            Case TypeCode.Boolean
                Return DataStoreColumnType.Boolean
            Case TypeCode.DateTime
                Return DataStoreColumnType.DateTime
            Case Else
                Return DataStoreColumnType.String
        End Select
    End Function

    ''' <summary>
    ''' {name, header, type, width, sortable, resizable, hideable, hidden, image, flex}.
    ''' </summary>
    Friend Function ToClientValue() As Object Implements IClientValue.ToClientValue
        Return New Dictionary(Of String, Object) From {
            {"name", mName}, {"header", HeaderText}, {"type", mType}, {"width", mWidth},
            {"sortable", mSortable}, {"resizable", mResizable}, {"hideable", mHideable},
            {"hidden", mHidden}, {"image", mHasImage}, {"flex", mFlex}}
    End Function

End Class
