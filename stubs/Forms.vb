' Part of the stand-in for the Weltavel servers and their client library: forms (sections and display items) and value formatting.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Xml.Linq

Namespace ZalvaRen.Weltavel.Common

    ''' <summary>
    ''' One entry of an item or link form: a field (ObjectID "FLD:..."), a valid-link list (ObjectID = ValidLinkKey text,
    ''' e.g. "VLK:1:F"), a custom action (ControlFormat "button text|expression") or a format row.
    ''' </summary>
    Public Class FormDisplayItem

        ''' <summary>
        ''' Options of a valid-link display item (seed attribute Options, comma list of these names).
        ''' </summary>
        Public Enum ControlFormatSettings_ValidLink
            AcceptNewItemsOnly
            DisableAllCreateAndLinkToExistingItems
            DisableCreateNewLinkedItem
            DisableLinkToExistingItems
            DisablePaste
            ForceForListAllItems
            ForceForSimpleQuery
            HideAllLinkLifeCycleButtons
            HideItemsInFinalState
            IsYYYYMMDDItemList
            LinkedItemList
            LinkVisibility
            ShowItemsInFinalState
        End Enum

        Public Enum DisplayItemType
            WeltavelField
            ValidLink
            CustomAction
            FormatRow
        End Enum

        Public Enum InheritableBoolean
            FalseValue = 0
            TrueValue = 1
        End Enum

        ''' <summary>
        ''' Text settings of a display item: the plug-in class of a custom action, the client plug-in listing link targets.
        ''' </summary>
        Public Enum eControlFormatSettings_GetValue
            PlugInClassName
            DynamicClientScript_PlugIn
        End Enum

        Private mstrObjectID As String
        Private mstrSectionID As String
        Private mstrLabel As String
        Private mstrHelp As String
        Private mstrControlFormat As String
        Private mzOptions As New List(Of ControlFormatSettings_ValidLink)
        Private mstrPlugInClassName As String
        Private mstrClientScriptPlugIn As String
        Private mintControlWidth, mintControlHeight, mintLabelWidth, mintPixelsBeforeControl, mintPixelsBeforeLabel As Integer
        Private meNewLine As InheritableBoolean
        Private mstrHide As String
        Friend ReadOnly HideFromList As Boolean

        ''' <summary>
        ''' From a seed &lt;DisplayItem Object Section [Label Help Width Height LabelWidth PixelsBeforeControl PixelsBeforeLabel
        ''' NewLine ControlFormat Options PlugInClassName ClientScriptPlugIn Hide HideFromList]/&gt;; rstrDefaultLabel when no Label.
        ''' Sizes left out are ControlSizes.Default.
        ''' </summary>
        Friend Sub New(ByVal rzXml As XElement, ByVal rstrDefaultLabel As String)
            mstrObjectID = rzXml.@Object
            mstrSectionID = If(rzXml.@Section, "")
            mstrLabel = If(rzXml.@Label, rstrDefaultLabel)
            mstrHelp = If(rzXml.@Help, "")
            mstrControlFormat = If(rzXml.@ControlFormat, "")
            For Each lstrOption As String In New Strings(rzXml.@Options, {","c}, True, True)
                mzOptions.Add(CType([Enum].Parse(GetType(ControlFormatSettings_ValidLink), lstrOption, True), ControlFormatSettings_ValidLink))
            Next
            mstrPlugInClassName = If(rzXml.@PlugInClassName, "")
            mstrClientScriptPlugIn = If(rzXml.@ClientScriptPlugIn, "")
            mintControlWidth = SizeOf(rzXml.@Width)
            mintControlHeight = SizeOf(rzXml.@Height)
            mintLabelWidth = SizeOf(rzXml.@LabelWidth)
            mintPixelsBeforeControl = SizeOf(rzXml.@PixelsBeforeControl)
            mintPixelsBeforeLabel = SizeOf(rzXml.@PixelsBeforeLabel)
            meNewLine = If(rzXml.@NewLine = "false", InheritableBoolean.FalseValue, InheritableBoolean.TrueValue)
            mstrHide = If(rzXml.@Hide, "")
            HideFromList = (rzXml.@HideFromList = "true")
        End Sub

        Private Shared Function SizeOf(ByVal rstrValue As String) As Integer
            Return If(rstrValue Is Nothing, ControlSizes.Default, CInt(rstrValue))
        End Function

        Public ReadOnly Property ObjectID As String
            Get
                Return mstrObjectID
            End Get
        End Property

        Public ReadOnly Property SectionID As String
            Get
                Return mstrSectionID
            End Get
        End Property

        ''' <summary>
        ''' The label; the field's name (or the link text) when the form gives none.
        ''' </summary>
        Public ReadOnly Property LabelText As String
            Get
                Return mstrLabel
            End Get
        End Property

        Public ReadOnly Property DisplayItemLabelTextOrLabelText As String
            Get
                Return mstrLabel
            End Get
        End Property

        Public ReadOnly Property HelpText As String
            Get
                Return mstrHelp
            End Get
        End Property

        Public ReadOnly Property ControlFormat As String
            Get
                Return mstrControlFormat
            End Get
        End Property

        Public Function ControlFormatSettings_GetValue(ByVal reSetting As eControlFormatSettings_GetValue) As String
            Return If(reSetting = eControlFormatSettings_GetValue.PlugInClassName, mstrPlugInClassName, mstrClientScriptPlugIn)
        End Function

        Public Function ControlFormatSettings_IsOptionSet(ByVal reOption As ControlFormatSettings_ValidLink) As Boolean
            Return mzOptions.Contains(reOption)
        End Function

        Public ReadOnly Property ControlWidth As Integer
            Get
                Return mintControlWidth
            End Get
        End Property

        ''' <summary>
        ''' Height in lines (ControlSizes.Default when not set); above 1 makes fixed-length text multi-line.
        ''' </summary>
        Public ReadOnly Property ControlHeight As Integer
            Get
                Return mintControlHeight
            End Get
        End Property

        Public ReadOnly Property LabelWidth As Integer
            Get
                Return mintLabelWidth
            End Get
        End Property

        Public ReadOnly Property PixelsBeforeControl As Integer
            Get
                Return mintPixelsBeforeControl
            End Get
        End Property

        Public ReadOnly Property PixelsBeforeLabel As Integer
            Get
                Return mintPixelsBeforeLabel
            End Get
        End Property

        ''' <summary>
        ''' FalseValue = the item joins the line of the item before it.
        ''' </summary>
        Public ReadOnly Property DisplayOnNewLine As InheritableBoolean
            Get
                Return meNewLine
            End Get
        End Property

        Public Function GetDisplayItemType() As DisplayItemType
            If mstrObjectID.StartsWith("FLD:", StringComparison.OrdinalIgnoreCase) Then Return DisplayItemType.WeltavelField
            If mstrObjectID.StartsWith("VLK:", StringComparison.OrdinalIgnoreCase) Then Return DisplayItemType.ValidLink
            If mstrControlFormat.Contains("|") OrElse mstrPlugInClassName <> "" Then Return DisplayItemType.CustomAction
            Return DisplayItemType.FormatRow
        End Function

        Public ReadOnly Property DisplaysAField As Boolean
            Get
                Return GetDisplayItemType() = DisplayItemType.WeltavelField
            End Get
        End Property

        Public ReadOnly Property DisplaysAValidLink As Boolean
            Get
                Return GetDisplayItemType() = DisplayItemType.ValidLink
            End Get
        End Property

        Public ReadOnly Property DisplaysACustomAction As Boolean
            Get
                Return GetDisplayItemType() = DisplayItemType.CustomAction
            End Get
        End Property

        ''' <summary>
        ''' True when the item's Hide condition holds for the values.
        ''' </summary>
        Public Function IsHideFromForm(ByVal rzEvaluator As ExpressionEvaluator, ByVal rzFieldDefs As FieldDefCollection, ByVal rzFieldData As FieldDataCollection) As Boolean
            Return rzEvaluator.IsTrue(mstrHide, rzFieldDefs, rzFieldData)
        End Function

#Region " Value formatting "

        ''' <summary>
        ''' A raw value as text for display: rstrDefault when empty; the value is converted by type
        ''' (yes/no labels, dates in the user's time zone, names of buckets, statuses, types, users and groups, item specs,
        ''' attachment names); with rblnTruncate, rintMaxLength above 0 shortens it with an ellipsis.
        ''' </summary>
        Public Function GetFormattedString(ByVal reType As FieldDef.FieldType, ByVal rstrRawValue As String, ByVal rstrDefault As String, ByVal rzCache As SessionCache,
                                           ByVal rintMaxLength As Integer, ByVal rblnTruncate As Boolean) As String
            If rstrRawValue Is Nothing OrElse rstrRawValue = "" Then Return rstrDefault
            Dim lstrText As String = rstrRawValue
            Select Case reType
                Case FieldDef.FieldType.Boolean
                    Dim lzLabels As New Strings(mstrControlFormat, {","c}, True, False)
                    Dim lstrYes As String = If(lzLabels.Count > 0 AndAlso lzLabels(0) <> "", lzLabels(0), "Yes")
                    Dim lstrNo As String = If(lzLabels.Count > 1 AndAlso lzLabels(1) <> "", lzLabels(1), "No")
                    lstrText = If(rstrRawValue = "1", lstrYes, If(rstrRawValue = "0", lstrNo, rstrRawValue))
                Case FieldDef.FieldType.Date
                    lstrText = GetFieldValueFormatted_Date(rstrRawValue, "")
                Case FieldDef.FieldType.DateTime
                    lstrText = GetFieldValueFormatted_DateTime(rstrRawValue, "")
                Case FieldDef.FieldType.Time
                    Dim ldtTime As Date
                    If FieldValues.TryParse(reType, rstrRawValue, ldtTime) Then lstrText = ldtTime.ToString("T")
                Case FieldDef.FieldType.Integer
                    lstrText = GetFieldValueFormatted_Integer(rstrRawValue, "")
                Case FieldDef.FieldType.Float
                    lstrText = GetFieldValueFormatted_Float(rstrRawValue, "")
                Case FieldDef.FieldType.Hex
                    lstrText = GetFieldValueFormatted_Hex(rstrRawValue, "")
                Case FieldDef.FieldType.Binary
                    lstrText = GetFieldValueFormatted_Binary(rstrRawValue)
                Case FieldDef.FieldType.Bucket, FieldDef.FieldType.Status, FieldDef.FieldType.ItemType, FieldDef.FieldType.User,
                     FieldDef.FieldType.Group, FieldDef.FieldType.GroupUser
                    lstrText = rzCache.ToString(rstrRawValue)
                Case FieldDef.FieldType.CIReference
                    Dim lzSpec As ObjectSpec = rzCache.GetObjectSpec(rstrRawValue)
                    If lzSpec IsNot Nothing Then lstrText = rzCache.ResolveObjectReferences(lzSpec.ToString)
                Case FieldDef.FieldType.FileAttachments
                    lstrText = String.Join(", ", New FileAttachmentCollection(New SerializedData(rstrRawValue)).Select(Function(f) f.Name))
                Case FieldDef.FieldType.History
                    Dim lzHistory As New HistoryEntryList(rstrRawValue)
                    lstrText = If(lzHistory.Count = 0, "", lzHistory(lzHistory.Count - 1).Text)
            End Select
            If rblnTruncate AndAlso rintMaxLength > 0 Then lstrText = lstrText.TruncateWithEllipses(rintMaxLength)
            Return lstrText
        End Function

        ''' <summary>
        ''' The formatted value HTML-encoded, line breaks as &lt;br&gt; and web addresses of text as links.
        ''' </summary>
        Public Function GetFormattedHTML(ByVal reType As FieldDef.FieldType, ByVal rstrRawValue As String, ByVal rzCache As SessionCache) As String
            Dim lstrHtml As String = Net.WebUtility.HtmlEncode(GetFormattedString(reType, rstrRawValue, "", rzCache, 0, True))
            Select Case reType
                Case FieldDef.FieldType.Alphanum, FieldDef.FieldType.AlphanumFixed, FieldDef.FieldType.AlphanumML, FieldDef.FieldType.SelectionTypeIn
                    lstrHtml = lstrHtml.ToHtmlWithLinks
            End Select
            Return lstrHtml.Replace(vbCrLf, "<br>").Replace(vbLf, "<br>")
        End Function

        ''' <summary>
        ''' A stored date with a .NET format (default "d"); rstrFormat "" = default. Unparsable values are returned as they are.
        ''' </summary>
        Public Function GetFieldValueFormatted_Date(ByVal rstrRawValue As String, ByVal rstrFormat As String) As String
            Dim ldtValue As Date
            If Not FieldValues.TryParse(FieldDef.FieldType.Date, rstrRawValue, ldtValue) Then Return rstrRawValue
            Return ldtValue.ToString(If(rstrFormat = "", "d", rstrFormat))
        End Function

        ''' <summary>
        ''' A stored (UTC) date-time in the user's time zone with a .NET format (default "g").
        ''' </summary>
        Public Function GetFieldValueFormatted_DateTime(ByVal rstrRawValue As String, ByVal rstrFormat As String) As String
            Dim ldtValue As Date
            If Not FieldValues.TryParse(FieldDef.FieldType.DateTime, rstrRawValue, ldtValue) Then Return rstrRawValue
            Dim ldtLocal As Date = TimeZoneInfo.ConvertTimeFromUtc(Date.SpecifyKind(ldtValue, DateTimeKind.Utc), ZalvaRen.Utilities.Globals.GetUsersTimeZone())
            Return ldtLocal.ToString(If(rstrFormat = "", "g", rstrFormat))
        End Function

        ''' <summary>
        ''' A stored number (invariant) with a .NET format (default "G").
        ''' </summary>
        Public Function GetFieldValueFormatted_Float(ByVal rstrRawValue As String, ByVal rstrFormat As String) As String
            Dim ldblValue As Double
            If Not Double.TryParse(rstrRawValue, NumberStyles.Float, CultureInfo.InvariantCulture, ldblValue) Then Return rstrRawValue
            Return ldblValue.ToString(If(rstrFormat = "", "G", rstrFormat))
        End Function

        ''' <summary>
        ''' A stored (decimal) whole number shown in upper-case hexadecimal, optionally padded by a format such as "X4".
        ''' </summary>
        Public Function GetFieldValueFormatted_Hex(ByVal rstrRawValue As String, ByVal rstrFormat As String) As String
            Dim llngValue As Long
            If Not Long.TryParse(rstrRawValue, NumberStyles.Integer, CultureInfo.InvariantCulture, llngValue) Then Return rstrRawValue
            Return llngValue.ToString(If(rstrFormat = "", "X", rstrFormat))
        End Function

        ''' <summary>
        ''' A stored whole number with a .NET format (default "0").
        ''' </summary>
        Public Function GetFieldValueFormatted_Integer(ByVal rstrRawValue As String, ByVal rstrFormat As String) As String
            Dim llngValue As Long
            If Not Long.TryParse(rstrRawValue, NumberStyles.Integer, CultureInfo.InvariantCulture, llngValue) Then Return rstrRawValue
            Return llngValue.ToString(If(rstrFormat = "", "0", rstrFormat))
        End Function

        ''' <summary>
        ''' A stored (decimal) whole number in base 2.
        ''' </summary>
        Public Shared Function GetFieldValueFormatted_Binary(ByVal rstrRawValue As String) As String
            Dim llngValue As Long
            If Not Long.TryParse(rstrRawValue, NumberStyles.Integer, CultureInfo.InvariantCulture, llngValue) Then Return rstrRawValue
            Return Convert.ToString(llngValue, 2)
        End Function

#End Region

        Public Function GetXMLFormattedString() As String
            Return New XElement("DisplayItem", New XAttribute("Object", mstrObjectID), New XAttribute("Section", mstrSectionID), New XAttribute("Label", mstrLabel),
                                New XAttribute("Width", mintControlWidth), New XAttribute("Height", mintControlHeight), New XAttribute("ControlFormat", mstrControlFormat),
                                New XAttribute("Options", String.Join(",", mzOptions)), New XAttribute("Hide", mstrHide)).ToString
        End Function

    End Class

    ''' <summary>
    ''' Marker of a display item size (width, height, label width, spacing) that the form leaves to the client's default.
    ''' </summary>
    Public Enum ControlSizes
        [Default] = -2
    End Enum

    ''' <summary>
    ''' The display items of a form in order, keyed by ObjectID.
    ''' </summary>
    Public Class FormDisplayItemCollection
        Inherits IdCollection(Of FormDisplayItem)

        Protected Overrides Function KeyOf(ByVal rzItem As FormDisplayItem) As String
            Return rzItem.ObjectID
        End Function

        Default Public ReadOnly Property Item(ByVal rKey As Object) As FormDisplayItem
            Get
                Return GetByKey(rKey)
            End Get
        End Property

        ''' <summary>
        ''' The items of one section.
        ''' </summary>
        Public Function Find(ByVal rstrSectionID As String) As FormDisplayItemCollection
            Return Subset(Function(i) String.Equals(i.SectionID, rstrSectionID, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' The items not marked HideFromList (list views leave those out).
        ''' </summary>
        Public Function ExcludeHideFromList() As FormDisplayItemCollection
            Return Subset(Function(i) Not i.HideFromList)
        End Function

        Private Function Subset(ByVal rzTest As Func(Of FormDisplayItem, Boolean)) As FormDisplayItemCollection
            Dim lzResult As New FormDisplayItemCollection
            For Each lzItem As FormDisplayItem In Me
                If rzTest(lzItem) Then lzResult.AddItem(lzItem)
            Next
            Return lzResult
        End Function

        ''' <summary>
        ''' The label of the field's display item, the field ID when the form does not show the field.
        ''' </summary>
        Public Function GetFieldLabelText(ByVal rstrFieldID As String) As String
            If Not Exists(rstrFieldID) Then Return rstrFieldID
            Return Item(rstrFieldID).LabelText
        End Function

        Public Function IsDisplayItemLabelUnique(ByVal rzItem As FormDisplayItem) As Boolean
            Return Not Me.Any(Function(i) i IsNot rzItem AndAlso String.Equals(i.LabelText, rzItem.LabelText, StringComparison.OrdinalIgnoreCase))
        End Function

    End Class

    ''' <summary>
    ''' A section (group box) of a form.
    ''' </summary>
    Public Class FormSection

        Private mstrID, mstrName, mstrDescription, mstrHide As String
        Private meShowExpanded As FormDisplayItem.InheritableBoolean
        Friend ReadOnly HideFromList As Boolean

        ''' <summary>
        ''' From a seed &lt;Section ID Name [Description Expanded="false" Hide HideFromList]/&gt;.
        ''' </summary>
        Friend Sub New(ByVal rzXml As XElement)
            mstrID = rzXml.@ID
            mstrName = rzXml.@Name
            mstrDescription = If(rzXml.@Description, "")
            mstrHide = If(rzXml.@Hide, "")
            meShowExpanded = If(rzXml.@Expanded = "false", FormDisplayItem.InheritableBoolean.FalseValue, FormDisplayItem.InheritableBoolean.TrueValue)
            HideFromList = (rzXml.@HideFromList = "true")
        End Sub

        Public ReadOnly Property ID As String
            Get
                Return mstrID
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return mstrName
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return mstrDescription
            End Get
        End Property

        Public ReadOnly Property ShowExpanded As FormDisplayItem.InheritableBoolean
            Get
                Return meShowExpanded
            End Get
        End Property

        Public Function IsHideFromForm(ByVal rzEvaluator As ExpressionEvaluator, ByVal rzFieldDefs As FieldDefCollection, ByVal rzFieldData As FieldDataCollection) As Boolean
            Return rzEvaluator.IsTrue(mstrHide, rzFieldDefs, rzFieldData)
        End Function

    End Class

    ''' <summary>
    ''' The sections of a form in display order.
    ''' </summary>
    Public Class FormSectionCollection
        Inherits IdCollection(Of FormSection)

        Protected Overrides Function KeyOf(ByVal rzItem As FormSection) As String
            Return rzItem.ID
        End Function

        Default Public ReadOnly Property Item(ByVal rKey As Object) As FormSection
            Get
                Return GetByKey(rKey)
            End Get
        End Property

        Public Function ExcludeHideFromList() As FormSectionCollection
            Dim lzResult As New FormSectionCollection
            For Each lzSection As FormSection In Me
                If Not lzSection.HideFromList Then lzResult.AddItem(lzSection)
            Next
            Return lzResult
        End Function

    End Class

    ''' <summary>
    ''' The definition of one form (item, version or link): fields, sections, display items, rules and sort fields.
    ''' A part inherits the entries of its base part; its own entries come after (and replace equal IDs).
    ''' </summary>
    Friend Class FormPart

        Friend ReadOnly Fields As New FieldDefCollection
        Friend ReadOnly Sections As New FormSectionCollection
        Friend ReadOnly DisplayItems As New FormDisplayItemCollection
        Friend ReadOnly Rules As New FieldRuleCollection
        Friend SortFields As String = ""

        Friend Sub New()
        End Sub

        ''' <summary>
        ''' A copy of the bases (in order) with the entries of rzXml (a seed element holding Field, Section, DisplayItem, Rule
        ''' elements and an optional SortFields attribute) added. Labels default to the field name or the link text.
        ''' </summary>
        Friend Sub New(ByVal rzBases As IEnumerable(Of FormPart), ByVal rzXml As XElement, ByVal rzLabelOf As Func(Of String, FieldDefCollection, String))
            For Each lzBase As FormPart In rzBases
                If lzBase Is Nothing Then Continue For
                For Each lzItem As FieldDef In lzBase.Fields : Fields.AddItem(lzItem) : Next
                For Each lzItem As FormSection In lzBase.Sections : Sections.AddItem(lzItem) : Next
                For Each lzItem As FormDisplayItem In lzBase.DisplayItems : DisplayItems.AddItem(lzItem) : Next
                For Each lzItem As FieldRule In lzBase.Rules : Rules.AddItem(lzItem) : Next
                If lzBase.SortFields <> "" Then SortFields = lzBase.SortFields
            Next
            If rzXml Is Nothing Then Exit Sub
            For Each lzXml As XElement In rzXml.Elements("Field") : Fields.AddItem(New FieldDef(lzXml)) : Next
            For Each lzXml As XElement In rzXml.Elements("Section") : Sections.AddItem(New FormSection(lzXml)) : Next
            For Each lzXml As XElement In rzXml.Elements("DisplayItem") : DisplayItems.AddItem(New FormDisplayItem(lzXml, rzLabelOf(lzXml.@Object, Fields))) : Next
            For Each lzXml As XElement In rzXml.Elements("Rule") : Rules.AddItem(New FieldRule(lzXml)) : Next
            If rzXml.@SortFields IsNot Nothing Then SortFields = rzXml.@SortFields
        End Sub

    End Class

End Namespace
