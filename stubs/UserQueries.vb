' Part of the stand-in for the Weltavel servers and their client library: saved user queries and their symbolic parameters.
Imports System.Collections
Imports System.ComponentModel
Imports System.Xml.Linq

Namespace ZalvaRen.Weltavel.Common

    ''' <summary>
    ''' A saved query (CQL, a query-builder find, reporting-db SQL) with its chart and grid settings, default
    ''' view and symbolic parameters ($$NAME$$ in the query text).
    ''' </summary>
    Public Class UserQuery
        Inherits PublishableItem

        ''' <summary>
        ''' Query language of a UserQuery.
        ''' </summary>
        Public Enum QueryType
            ''' <summary>CQL text.</summary>
            CQL = 1
            ''' <summary>A serialized CIQuery (standard, system-defined queries).</summary>
            Find = 2
            ''' <summary>SQL on the reporting database.</summary>
            ReportingDbSql = 3
        End Enum

        ''' <summary>
        ''' Default results view.
        ''' </summary>
        Public Enum ViewType
            List = 0
            Grid = 1
            Chart = 2
        End Enum

        ''' <summary>
        ''' Symbolic names resolved without a definition.
        ''' </summary>
        Friend Shared ReadOnly ReservedSymbolics As String() = {"MYNAME", "MYUSERID", "HOMEGROUP"}

        Private ReadOnly meType As QueryType
        Private ReadOnly mstrQueryString As String
        Private ReadOnly mzChartConfig As ChartUserConfig
        Private ReadOnly mstrGridXmlConfig As String
        Private ReadOnly meDefaultView As ViewType
        Private ReadOnly mzSymbolics As QuerySymbolicCollection

        Public Sub New(ByVal rzOptions As PublishingOptions, ByVal reType As QueryType, ByVal rstrQueryString As String, ByVal rzChartConfig As ChartUserConfig, ByVal rstrGridXmlConfig As String, ByVal reDefaultView As ViewType, Optional ByVal rzSymbolics As QuerySymbolicCollection = Nothing)
            MyBase.New(rzOptions)
            meType = reType
            mstrQueryString = If(rstrQueryString, "")
            mzChartConfig = rzChartConfig
            mstrGridXmlConfig = If(rstrGridXmlConfig, "")
            meDefaultView = reDefaultView
            mzSymbolics = If(rzSymbolics, New QuerySymbolicCollection)
        End Sub

        Public ReadOnly Property Type As QueryType
            Get
                Return meType
            End Get
        End Property

        Public ReadOnly Property QueryString As String
            Get
                Return mstrQueryString
            End Get
        End Property

        Public ReadOnly Property ChartConfig As ChartUserConfig
            Get
                Return mzChartConfig
            End Get
        End Property

        Public ReadOnly Property GridXmlConfig As String
            Get
                Return mstrGridXmlConfig
            End Get
        End Property

        Public ReadOnly Property DefaultView As ViewType
            Get
                Return meDefaultView
            End Get
        End Property

        Public ReadOnly Property Symbolics As QuerySymbolicCollection
            Get
                Return mzSymbolics
            End Get
        End Property

        ''' <summary>
        ''' Names used as $$NAME$$ in the query text that are neither defined nor reserved.
        ''' </summary>
        Public Function FindMissingSymbolics() As Strings
            Dim lzMissing As New Strings
            Dim lstrBits() As String = mstrQueryString.Split(New String() {"$$"}, StringSplitOptions.None)
            For lintIndex As Integer = 1 To lstrBits.Length - 2 Step 2
                Dim lstrName As String = lstrBits(lintIndex).ToUpper
                If ReservedSymbolics.Contains(lstrName) OrElse mzSymbolics.Exists(lstrName) Then Continue For
                lzMissing.AddIfNotPresent(lstrBits(lintIndex))
            Next
            Return lzMissing
        End Function

        ''' <summary>
        ''' Standard (unsaved) queries take their enum name as ID.
        ''' </summary>
        Public Sub SetObjectID(ByVal rstrObjID As String)
            ObjectID = rstrObjID
        End Sub

        Friend Overrides ReadOnly Property TypeFlag As PublishableItemTypeFlags
            Get
                Return PublishableItemTypeFlags.UserQuery
            End Get
        End Property

        Friend Overrides Function Copy() As PublishableItem
            Dim lzCopy As New UserQuery(Me.PublishingOptions.Clone, meType, mstrQueryString, If(mzChartConfig Is Nothing, Nothing, mzChartConfig.Clone), mstrGridXmlConfig, meDefaultView, mzSymbolics.Clone)
            lzCopy.SetID(ObjectID)
            Return lzCopy
        End Function

        Friend Overrides Function GetLogValues() As Dictionary(Of String, String)
            Dim lzValues As Dictionary(Of String, String) = MyBase.GetLogValues()
            lzValues("Query type") = meType.ToString
            lzValues("Query") = mstrQueryString
            lzValues("Default view") = meDefaultView.ToString
            lzValues("Symbolics") = String.Join(", ", mzSymbolics.Select(Function(s) s.Name))
            Return lzValues
        End Function

        ''' <summary>
        ''' From &lt;UserQuery id name category description owner type view&gt; with &lt;PermittedGroup id&gt;,
        ''' &lt;QueryString&gt;, &lt;Symbolic name type prompt itemType where contextMenu&gt;, &lt;Chart groupBy1 groupBy2 type
        ''' format period&gt; and &lt;GridXml&gt; children (enum values by name).
        ''' </summary>
        Friend Shared Function FromXml(ByVal rzElement As XElement) As UserQuery
            Dim lzSymbolics As New QuerySymbolicCollection
            For Each lzSymbolic As XElement In rzElement.Elements("Symbolic")
                lzSymbolics.Add(QuerySymbolic.FromXml(lzSymbolic))
            Next
            Dim lzQuery As New UserQuery(OptionsFromXml(rzElement),
                                         ChartUserConfig.ParseEnum(CStr(rzElement.Attribute("type")), QueryType.CQL),
                                         If(CStr(rzElement.Element("QueryString")), ""),
                                         ChartUserConfig.FromXml(rzElement.Element("Chart")),
                                         If(CStr(rzElement.Element("GridXml")), ""),
                                         ChartUserConfig.ParseEnum(CStr(rzElement.Attribute("view")), ViewType.Grid),
                                         lzSymbolics)
            lzQuery.SetID(If(CStr(rzElement.Attribute("id")), ""))
            Return lzQuery
        End Function

    End Class

    ''' <summary>
    ''' A named parameter of a user query, asked for when the query runs: a text, number, date or flag, or
    ''' items picked from a CQL select of one item type.
    ''' </summary>
    Public Class QuerySymbolic

        ''' <summary>
        ''' Kind of symbolic.
        ''' </summary>
        Public Enum SymbolicType
            ''' <summary>One item picked from a list (also offered on the item's context menu).</summary>
            <Description("Item")> ItemID = 1
            ''' <summary>Several items picked from a list (also offered on the items' context menu).</summary>
            <Description("Item list")> UserLinkedList = 2
            <Description("Text")> Text = 3
            <Description("Date")> [Date] = 4
            <Description("Decimal number")> [Decimal] = 5
            ''' <summary>A whole number (0/1 for a flag).</summary>
            <Description("Flag")> Flag = 6
            <Description("Linked item list")> CILinkedList = 7
            <Description("Date and time")> kDateTime = 8
        End Enum

        Private Const VERSION_SUFFIX As String = ":V"

        Private ReadOnly mstrName As String
        Private ReadOnly meType As SymbolicType
        Private ReadOnly mstrUserPrompt As String
        Private ReadOnly mstrItemTypeSpec As String
        Private ReadOnly mstrWhereCondition As String
        Private ReadOnly mblnIsContextMenuEnabled As Boolean

        ''' <summary>
        ''' rstrItemTypeSpec: an item type ID, with ":V" appended to pick versions.
        ''' </summary>
        Public Sub New(ByVal rstrName As String, ByVal reType As SymbolicType, ByVal rstrUserPrompt As String, ByVal rstrItemTypeSpec As String, ByVal rstrWhereCondition As String, ByVal rblnIsContextMenuEnabled As Boolean)
            mstrName = If(rstrName, "")
            meType = reType
            mstrUserPrompt = If(rstrUserPrompt, "")
            mstrItemTypeSpec = If(rstrItemTypeSpec, "")
            mstrWhereCondition = If(rstrWhereCondition, "")
            mblnIsContextMenuEnabled = rblnIsContextMenuEnabled
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return mstrName
            End Get
        End Property

        Public ReadOnly Property Type As SymbolicType
            Get
                Return meType
            End Get
        End Property

        Public ReadOnly Property UserPrompt As String
            Get
                Return mstrUserPrompt
            End Get
        End Property

        ''' <summary>
        ''' CQL condition limiting the items offered.
        ''' </summary>
        Public ReadOnly Property WhereCondition As String
            Get
                Return mstrWhereCondition
            End Get
        End Property

        Public ReadOnly Property ItemTypeSpec As String
            Get
                Return mstrItemTypeSpec
            End Get
        End Property

        Public Function GetItemTypeId() As String
            If IsSelectVersion Then Return mstrItemTypeSpec.Substring(0, mstrItemTypeSpec.Length - VERSION_SUFFIX.Length)
            Return mstrItemTypeSpec
        End Function

        ''' <summary>
        ''' "FIND [type] WHERE condition" (VERSION for versions) listing the items offered.
        ''' </summary>
        Public Function GetItemSelectCql() As String
            Dim lstrCql As String = "FIND [" & GetItemTypeId() & "]"
            If IsSelectVersion Then lstrCql &= " VERSION"
            If mstrWhereCondition.Trim <> "" Then lstrCql &= " WHERE " & mstrWhereCondition.Trim
            Return lstrCql
        End Function

        Public ReadOnly Property IsContextMenuEnabled As Boolean
            Get
                Return mblnIsContextMenuEnabled
            End Get
        End Property

        Public ReadOnly Property IsSelectVersion As Boolean
            Get
                Return mstrItemTypeSpec.EndsWith(VERSION_SUFFIX, StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public Function Clone() As QuerySymbolic
            Return New QuerySymbolic(mstrName, meType, mstrUserPrompt, mstrItemTypeSpec, mstrWhereCondition, mblnIsContextMenuEnabled)
        End Function

        Friend Function IsSameAs(ByVal rzOther As QuerySymbolic) As Boolean
            Return mstrName = rzOther.mstrName AndAlso meType = rzOther.meType AndAlso mstrUserPrompt = rzOther.mstrUserPrompt AndAlso
                   mstrItemTypeSpec = rzOther.mstrItemTypeSpec AndAlso mstrWhereCondition = rzOther.mstrWhereCondition AndAlso
                   mblnIsContextMenuEnabled = rzOther.mblnIsContextMenuEnabled
        End Function

        Friend Shared Function FromXml(ByVal rzElement As XElement) As QuerySymbolic
            Return New QuerySymbolic(If(CStr(rzElement.Attribute("name")), ""),
                                     ChartUserConfig.ParseEnum(CStr(rzElement.Attribute("type")), SymbolicType.Text),
                                     If(CStr(rzElement.Attribute("prompt")), ""), If(CStr(rzElement.Attribute("itemType")), ""),
                                     If(CStr(rzElement.Attribute("where")), ""), CStr(rzElement.Attribute("contextMenu")) = "1")
        End Function

    End Class

    ''' <summary>
    ''' The symbolics of a query keyed by upper-case name, in the order added.
    ''' </summary>
    Public Class QuerySymbolicCollection
        Inherits ListCollectionBase(Of QuerySymbolic)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Adds a symbolic; one of the same name is replaced.
        ''' </summary>
        Public Sub Add(ByVal rzSymbolic As QuerySymbolic)
            Remove(rzSymbolic.Name)
            mzList.Add(rzSymbolic)
        End Sub

        Public Function Clone() As QuerySymbolicCollection
            Dim lzClone As New QuerySymbolicCollection
            For Each lzSymbolic As QuerySymbolic In mzList
                lzClone.mzList.Add(lzSymbolic.Clone)
            Next
            Return lzClone
        End Function

        Public Function Exists(ByVal rstrName As String) As Boolean
            Return mzList.Any(Function(s) s.Name.Equals(rstrName, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' True when the other collection differs (names, order aside, or any setting).
        ''' </summary>
        Public Function IsChanged(ByVal rzOriginal As QuerySymbolicCollection) As Boolean
            If rzOriginal Is Nothing OrElse rzOriginal.Count <> mzList.Count Then Return True
            For Each lzSymbolic As QuerySymbolic In mzList
                If Not rzOriginal.Exists(lzSymbolic.Name) OrElse Not rzOriginal.Item(lzSymbolic.Name).IsSameAs(lzSymbolic) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' The symbolic of that name (any case); Nothing when there is none.
        ''' </summary>
        Public Function Item(ByVal rstrName As String) As QuerySymbolic
            Return mzList.FirstOrDefault(Function(s) s.Name.Equals(rstrName, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' The upper-case names.
        ''' </summary>
        Public ReadOnly Property KeyList As KeyList
            Get
                Return New KeyList(mzList.Select(Function(s) s.Name.ToUpper))
            End Get
        End Property

        Public Sub Remove(ByVal rstrName As String)
            mzList.RemoveAll(Function(s) s.Name.Equals(rstrName, StringComparison.OrdinalIgnoreCase))
        End Sub

    End Class

End Namespace
