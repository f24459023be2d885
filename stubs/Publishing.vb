' Part of the stand-in for the Weltavel servers and their client library: publishable items (saved queries, dashboards) and chart settings.
Imports System.Collections
Imports System.Xml.Linq

Namespace ZalvaRen.Weltavel.Common

    ''' <summary>
    ''' Kinds of publishable items (Or-ed): UserQuery for saved queries, Against for dashboards.
    ''' </summary>
    <Flags>
    Public Enum PublishableItemTypeFlags
        UserQuery = 1
        Against = 2
    End Enum

    ''' <summary>
    ''' Base of user-published objects (user queries, dashboards) with their publishing options.
    ''' </summary>
    Public MustInherit Class PublishableItem
        Inherits WeltavelObject

        Protected Sub New(ByVal rzOptions As PublishingOptions)
            Me.PublishingOptions = rzOptions
        End Sub

        Public Property PublishingOptions As PublishingOptions

        ''' <summary>
        ''' Visible to its owner, to members of the owning group, and to everyone when it is public; a
        ''' group-owned item restricted to permitted groups is visible to their members.
        ''' </summary>
        Public Function IsVisibleToUser(ByVal rstrUserObjID As String, ByVal rzGroupIDs As KeyList) As Boolean
            Dim lzOptions As PublishingOptions = Me.PublishingOptions
            If lzOptions.Owner.Equals(rstrUserObjID, StringComparison.OrdinalIgnoreCase) Then Return True
            If lzOptions.Owner.Equals(PublishingOptions.SYSTEM_OWNER, StringComparison.OrdinalIgnoreCase) Then Return True
            If lzOptions.IsPrivate Then Return False
            If lzOptions.PermittedGroups.Count = 0 Then Return True
            If rzGroupIDs Is Nothing Then Return False
            If rzGroupIDs.Contains(lzOptions.Owner) Then Return True
            For Each lstrGroupID As String In lzOptions.PermittedGroups
                If rzGroupIDs.Contains(lstrGroupID) Then Return True
            Next
            Return False
        End Function

        Friend MustOverride ReadOnly Property TypeFlag As PublishableItemTypeFlags

        ''' <summary>
        ''' A copy for the caller (the store keeps its own).
        ''' </summary>
        Friend MustOverride Function Copy() As PublishableItem

        Friend Sub SetID(ByVal rstrObjectID As String)
            ObjectID = rstrObjectID
        End Sub

        Public Overrides Function ToString() As String
            Return Me.PublishingOptions.DisplayName
        End Function

        ''' <summary>
        ''' Field values shown in the transaction log.
        ''' </summary>
        Friend Overridable Function GetLogValues() As Dictionary(Of String, String)
            Dim lzOptions As PublishingOptions = Me.PublishingOptions
            Return New Dictionary(Of String, String) From {
                {"Name", lzOptions.Name}, {"Category", lzOptions.ShortcutCategory}, {"Description", lzOptions.Description},
                {"Owner", lzOptions.Owner}, {"Permitted groups", lzOptions.PermittedGroups.ToString(", ")}}
        End Function

        Friend Shared Function OptionsFromXml(ByVal rzElement As XElement) As PublishingOptions
            Dim lzGroups As New KeyList
            For Each lzGroup As XElement In rzElement.Elements("PermittedGroup")
                lzGroups.Add(CStr(lzGroup.Attribute("id")))
            Next
            Return New PublishingOptions(If(CStr(rzElement.Attribute("name")), ""), If(CStr(rzElement.Attribute("category")), ""),
                                         If(CStr(rzElement.Attribute("description")), ""), If(CStr(rzElement.Attribute("owner")), ""), lzGroups)
        End Function

    End Class

    ''' <summary>
    ''' Publishable items keyed by ObjectID.
    ''' </summary>
    Public Class PublishableItemCollection
        Inherits ListCollectionBase(Of PublishableItem)

        Public Sub New()
        End Sub

        Public Sub Add(ByVal rzItem As PublishableItem)
            Remove(rzItem.ObjectID)
            mzList.Add(rzItem)
        End Sub

        Public Function Exists(ByVal rstrObjID As String) As Boolean
            Return mzList.Any(Function(i) i.ObjectID.Equals(rstrObjID, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' By ObjectID, or by 1-based index.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal rKey As Object) As PublishableItem
            Get
                If TypeOf rKey Is String Then Return mzList.First(Function(i) i.ObjectID.Equals(CStr(rKey), StringComparison.OrdinalIgnoreCase))
                Return mzList(CInt(rKey) - 1)
            End Get
        End Property

        Public ReadOnly Property KeyList As KeyList
            Get
                Return New KeyList(mzList.Select(Function(i) i.ObjectID))
            End Get
        End Property

        Public Sub Remove(ByVal rstrObjID As String)
            mzList.RemoveAll(Function(i) i.ObjectID.Equals(rstrObjID, StringComparison.OrdinalIgnoreCase))
        End Sub

    End Class

    ''' <summary>
    ''' Name, category, description, owner (a user: private; a group: published) and permitted groups of a
    ''' publishable item. "USR:$SYSTEM" owns the standard queries.
    ''' </summary>
    Public Class PublishingOptions

        Friend Const SYSTEM_OWNER As String = "USR:$SYSTEM"

        Private ReadOnly mstrName As String
        Private ReadOnly mstrShortcutCategory As String
        Private ReadOnly mstrDescription As String
        Private ReadOnly mstrOwner As String
        Private ReadOnly mzPermittedGroups As KeyList

        Public Sub New(ByVal rstrName As String, ByVal rstrShortcutCategory As String, ByVal rstrDescription As String, ByVal rstrOwnerObjID As String, ByVal rzPermittedGroups As KeyList)
            mstrName = If(rstrName, "")
            mstrShortcutCategory = If(rstrShortcutCategory, "")
            mstrDescription = If(rstrDescription, "")
            mstrOwner = If(rstrOwnerObjID, "")
            mzPermittedGroups = New KeyList
            If rzPermittedGroups IsNot Nothing Then
                For Each lstrGroupID As String In rzPermittedGroups
                    mzPermittedGroups.Add(lstrGroupID)
                Next
            End If
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return mstrName
            End Get
        End Property

        ''' <summary>
        ''' The name, or "(unnamed)" while there is none.
        ''' </summary>
        Public ReadOnly Property DisplayName As String
            Get
                If mstrName.Trim = "" Then Return "(unnamed)"
                Return mstrName
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return mstrDescription
            End Get
        End Property

        ''' <summary>
        ''' Menu category; "" = none.
        ''' </summary>
        Public ReadOnly Property ShortcutCategory As String
            Get
                Return mstrShortcutCategory
            End Get
        End Property

        ''' <summary>
        ''' The owning user or group ID.
        ''' </summary>
        Public ReadOnly Property Owner As String
            Get
                Return mstrOwner
            End Get
        End Property

        ''' <summary>
        ''' Groups a group-owned item is restricted to (empty: everyone).
        ''' </summary>
        Public ReadOnly Property PermittedGroups As KeyList
            Get
                Return mzPermittedGroups
            End Get
        End Property

        ''' <summary>
        ''' Owned by a user.
        ''' </summary>
        Public ReadOnly Property IsPrivate As Boolean
            Get
                Return mstrOwner.StartsWith("USR:", StringComparison.OrdinalIgnoreCase) AndAlso Not mstrOwner.Equals(SYSTEM_OWNER, StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ''' <summary>
        ''' Published: owned by a group (possibly restricted to permitted groups) or the system, as the
        ''' publishing form's Public option.
        ''' </summary>
        Public ReadOnly Property IsPublic As Boolean
            Get
                Return Not IsPrivate
            End Get
        End Property

        Public Function IsChanged(ByVal rzOther As PublishingOptions) As Boolean
            If rzOther Is Nothing Then Return True
            Return mstrName <> rzOther.mstrName OrElse mstrShortcutCategory <> rzOther.mstrShortcutCategory OrElse
                   mstrDescription <> rzOther.mstrDescription OrElse mstrOwner <> rzOther.mstrOwner OrElse
                   Not mzPermittedGroups.Compare(rzOther.mzPermittedGroups).IsSame
        End Function

        Public Function Clone() As PublishingOptions
            Return New PublishingOptions(mstrName, mstrShortcutCategory, mstrDescription, mstrOwner, mzPermittedGroups)
        End Function

    End Class

    ''' <summary>
    ''' A dashboard (a published arrangement of queries and charts).
    ''' </summary>
    Public Class Dashboard
        Inherits PublishableItem

        Friend Sub New(ByVal rzOptions As PublishingOptions)
            MyBase.New(rzOptions)
        End Sub

        Friend Overrides ReadOnly Property TypeFlag As PublishableItemTypeFlags
            Get
                Return PublishableItemTypeFlags.Against
            End Get
        End Property

        Friend Overrides Function Copy() As PublishableItem
            Dim lzCopy As New Dashboard(Me.PublishingOptions.Clone)
            lzCopy.SetID(ObjectID)
            Return lzCopy
        End Function

    End Class

    ''' <summary>
    ''' Chart settings of a query: type, data format, up to two group-by fields and the date grouping period.
    ''' </summary>
    Public Class ChartUserConfig

        ''' <summary>
        ''' Chart kinds.
        ''' </summary>
        Public Enum ChartType
            RadarPlot = 0
            BarChart = 1
            BarStackedChart = 2
            ColumnChart = 3
            ColumnStackedChart = 4
            PieChart = 5
            lineChart = 6
            DoughnutChart = 7
            BarChart3D = 11
            BarStackedChart3D = 12
            ColumnChart3D = 13
            ColumnStackedChart3D = 14
            PieChart3D = 15
            lineChart3D = 16
            DoughnutChart3D = 17
        End Enum

        ''' <summary>
        ''' How query data is summarised: Unsummarised counts the rows per group-by value; the Summary
        ''' formats take already summarised columns.
        ''' </summary>
        Public Enum ChartDataFormat
            Unsummarised = 0
            SummaryByCol1 = 1
            SummaryByCols1And2 = 2
            SummarySingleRow = 3
        End Enum

        ''' <summary>
        ''' Date grouping of chart categories (the numbers match the web server's ChartDateGroupingPeriod).
        ''' </summary>
        Public Enum DateGroupingPeriod
            ByDay = 10
            ByWeek = 20
            ByMonth = 30
            ByYear = 40
        End Enum

        Private ReadOnly mintValues() As Integer

        ''' <summary>
        ''' The four integers are kept as given (callers pass 0).
        ''' </summary>
        Public Sub New(ByVal rstrGroupByField1 As String, ByVal rstrGroupByField2 As String, ByVal reType As ChartType, ByVal reDataFormat As ChartDataFormat, ByVal rePeriod As DateGroupingPeriod, ByVal rint1 As Integer, ByVal rint2 As Integer, ByVal rint3 As Integer, ByVal rint4 As Integer)
            Me.GroupByField1 = If(rstrGroupByField1, "")
            Me.GroupByField2 = If(rstrGroupByField2, "")
            Me.Type = reType
            Me.DataFormat = reDataFormat
            Me.GroupingPeriod = rePeriod
            mintValues = {rint1, rint2, rint3, rint4}
        End Sub

        Public Property Type As ChartType
        Public Property DataFormat As ChartDataFormat
        Public Property GroupByField1 As String
        Public Property GroupByField2 As String
        Public Property GroupingPeriod As DateGroupingPeriod

        Public Function Clone() As ChartUserConfig
            Return New ChartUserConfig(GroupByField1, GroupByField2, Type, DataFormat, GroupingPeriod, mintValues(0), mintValues(1), mintValues(2), mintValues(3))
        End Function

        ''' <summary>
        ''' Settings from a &lt;Chart&gt; element (enum names); defaults for what is missing.
        ''' </summary>
        Friend Shared Function FromXml(ByVal rzElement As XElement) As ChartUserConfig
            If rzElement Is Nothing Then Return New ChartUserConfig("", "", ChartType.PieChart, ChartDataFormat.Unsummarised, DateGroupingPeriod.ByMonth, 0, 0, 0, 0)
            Return New ChartUserConfig(If(CStr(rzElement.Attribute("groupBy1")), ""), If(CStr(rzElement.Attribute("groupBy2")), ""),
                                       ParseEnum(CStr(rzElement.Attribute("type")), ChartType.PieChart),
                                       ParseEnum(CStr(rzElement.Attribute("format")), ChartDataFormat.Unsummarised),
                                       ParseEnum(CStr(rzElement.Attribute("period")), DateGroupingPeriod.ByMonth), 0, 0, 0, 0)
        End Function

        Friend Shared Function ParseEnum(Of T As Structure)(ByVal rstrValue As String, ByVal rDefault As T) As T
            Dim lValue As T
            If rstrValue IsNot Nothing AndAlso [Enum].TryParse(rstrValue, True, lValue) Then Return lValue
            Return rDefault
        End Function

    End Class

    ''' <summary>
    ''' An external data source definition (its kind is named in error messages).
    ''' </summary>
    Public Class ExternalDataSource

        ''' <summary>
        ''' External data source kind.
        ''' </summary>
        Public Enum DataSourceType
            SqlServer = 0
        End Enum

    End Class

End Namespace
