' Part of the stand-in for the Weltavel servers and their client library: field definitions, field rules and thresholds.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Globalization
Imports System.Xml.Linq

Namespace ZalvaRen.Weltavel.Common

    ''' <summary>
    ''' Definition of one field ("FLD:..."): name, type, format, range or selection list and length.
    ''' User fields are "FLD:U$...", system fields "FLD:A$..." (set by the server) and "FLD:O$..." (object properties).
    ''' </summary>
    Public Class FieldDef

        ''' <summary>
        ''' Storage and editing kind of a field value (all values are kept as strings).
        ''' </summary>
        Public Enum FieldType
            <Description("Text")> Alphanum
            <Description("Multi-line text")> AlphanumML
            <Description("Fixed-length text")> AlphanumFixed
            <Description("Yes/No")> [Boolean]
            <Description("Integer")> [Integer]
            <Description("Decimal")> Float
            <Description("Hexadecimal")> Hex
            <Description("Binary")> Binary
            <Description("Date")> [Date]
            <Description("Date and time")> DateTime
            <Description("Time")> Time
            <Description("Selection list")> List
            <Description("Selection list or typed text")> SelectionTypeIn
            <Description("Bucket")> Bucket
            <Description("Status")> Status
            <Description("Item type")> ItemType
            <Description("User")> User
            <Description("Group")> Group
            <Description("Group and user")> GroupUser
            <Description("File attachments")> FileAttachments
            <Description("History")> History
            <Description("Item reference")> CIReference
            <Description("Section heading")> Section
            <Description("Password")> Password
        End Enum

        ''' <summary>
        ''' Display format of a field; None is plain.
        ''' </summary>
        Public Enum FieldFormat
            None
            Creator
            CurrentState
            DisplayAsBinaryOrHex
            IntegerSeparator
            RichText
        End Enum

        Private mstrID As String
        Private mstrName As String
        Private mstrDescription As String = ""
        Private meType As FieldType
        Private meFormat As FieldFormat = FieldFormat.None
        Private mstrRangeLow As String = ""
        Private mstrRangeHigh As String = ""
        Private mintTextLength As Integer
        Private mblnIsAggregate As Boolean

        ''' <summary>
        ''' An ad-hoc definition (list columns); the name is the ID.
        ''' </summary>
        Public Sub New(ByVal rstrID As String, ByVal reType As FieldType)
            mstrID = rstrID
            mstrName = rstrID
            meType = reType
        End Sub

        ''' <summary>
        ''' From a seed &lt;Field ID Name Type [Format Description RangeLow RangeHigh TextLength Aggregate]/&gt;.
        ''' </summary>
        Friend Sub New(ByVal rzXml As XElement)
            mstrID = rzXml.@ID
            mstrName = If(rzXml.@Name, mstrID)
            meType = CType([Enum].Parse(GetType(FieldType), rzXml.@Type, True), FieldType)
            If rzXml.@Format IsNot Nothing Then meFormat = CType([Enum].Parse(GetType(FieldFormat), rzXml.@Format, True), FieldFormat)
            mstrDescription = If(rzXml.@Description, "")
            mstrRangeLow = If(rzXml.@RangeLow, "")
            mstrRangeHigh = If(rzXml.@RangeHigh, "")
            mintTextLength = CInt(If(rzXml.@TextLength, "0"))
            mblnIsAggregate = (rzXml.@Aggregate = "true")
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

        Public ReadOnly Property Type As FieldType
            Get
                Return meType
            End Get
        End Property

        Public ReadOnly Property Format As FieldFormat
            Get
                Return meFormat
            End Get
        End Property

        ''' <summary>
        ''' Lowest allowed value; for selection lists the list itself, values separated by "|".
        ''' </summary>
        Public ReadOnly Property RangeLow As String
            Get
                Return mstrRangeLow
            End Get
        End Property

        Public ReadOnly Property RangeHigh As String
            Get
                Return mstrRangeHigh
            End Get
        End Property

        ''' <summary>
        ''' Maximum text length, 0 = unlimited.
        ''' </summary>
        Public ReadOnly Property TextLength As Integer
            Get
                Return mintTextLength
            End Get
        End Property

        ''' <summary>
        ''' True for fields whose value the server aggregates from other items (read-only on forms).
        ''' </summary>
        Public ReadOnly Property IsAggregate As Boolean
            Get
                Return mblnIsAggregate
            End Get
        End Property

        ''' <summary>
        ''' The values of a selection list.
        ''' </summary>
        Public Function GetRangeSelectionList() As Strings
            If meType <> FieldType.List AndAlso meType <> FieldType.SelectionTypeIn Then Return New Strings
            Return New Strings(mstrRangeLow, New Char() {"|"c}, True, True)
        End Function

        Public Function GetXMLFormattedString() As String
            Return New XElement("Field", New XAttribute("ID", mstrID), New XAttribute("Name", mstrName), New XAttribute("Type", meType.ToString),
                                New XAttribute("Format", meFormat.ToString), New XAttribute("RangeLow", mstrRangeLow), New XAttribute("RangeHigh", mstrRangeHigh),
                                New XAttribute("TextLength", mintTextLength), New XAttribute("Description", mstrDescription)).ToString
        End Function

        ''' <summary>
        ''' Checks a raw value against the type, length, range and lists of the field: "" = valid, else the message.
        ''' An empty value is valid (mandatory fields are checked by the rules).
        ''' </summary>
        Public Function ValidateFieldValue(ByVal rstrValue As String, ByVal rzCache As SessionCache) As String
            If rstrValue Is Nothing OrElse rstrValue = "" Then Return ""
            Select Case meType
                Case FieldType.Alphanum, FieldType.AlphanumFixed, FieldType.AlphanumML, FieldType.SelectionTypeIn
                    Dim lintMax As Integer = If(mintTextLength > 0, mintTextLength, If(meType = FieldType.Alphanum, 255, 0))
                    If lintMax > 0 AndAlso rstrValue.Length > lintMax Then Return $"{mstrName} may hold at most {lintMax} characters"
                Case FieldType.Boolean
                    If rstrValue <> "1" AndAlso rstrValue <> "0" Then Return $"{mstrName} must be Yes or No"
                Case FieldType.Integer, FieldType.Hex, FieldType.Binary
                    Dim llngValue As Long
                    If Not Long.TryParse(rstrValue, NumberStyles.Integer, CultureInfo.InvariantCulture, llngValue) Then Return $"{rstrValue} is not a valid whole number"
                    Return CheckRange(llngValue, Function(s) CDbl(Long.Parse(s, CultureInfo.InvariantCulture)))
                Case FieldType.Float
                    Dim ldblValue As Double
                    If Not Double.TryParse(rstrValue, NumberStyles.Float, CultureInfo.InvariantCulture, ldblValue) Then Return $"{rstrValue} is not a valid number"
                    Return CheckRange(ldblValue, Function(s) Double.Parse(s, CultureInfo.InvariantCulture))
                Case FieldType.Date, FieldType.DateTime, FieldType.Time
                    Dim ldtValue As Date
                    If Not FieldValues.TryParse(meType, rstrValue, ldtValue) Then Return $"{rstrValue} is not a valid {GetDescription(meType).ToLower}"
                    Return CheckRange(ldtValue.Ticks, Function(s)
                                                          Dim ldtBound As Date
                                                          If Not FieldValues.TryParse(meType, s, ldtBound) Then Return Double.NaN
                                                          Return ldtBound.Ticks
                                                      End Function)
                Case FieldType.List
                    If Not GetRangeSelectionList().Contains(rstrValue) Then Return $"{rstrValue} is not one of the values of {mstrName}"
                Case FieldType.Bucket
                    If Not rzCache.Buckets.Exists(rstrValue) Then Return $"Unknown bucket {rstrValue}"
                Case FieldType.Status
                    If Not rzCache.Statuses.Exists(rstrValue) Then Return $"Unknown status {rstrValue}"
                Case FieldType.ItemType
                    If Not rzCache.CITypes.Exists(rstrValue) Then Return $"Unknown item type {rstrValue}"
                Case FieldType.User
                    If Not rzCache.Users.Exists(rstrValue) Then Return $"Unknown user {rstrValue}"
                Case FieldType.Group
                    If Not rzCache.Groups.Exists(rstrValue) Then Return $"Unknown group {rstrValue}"
                Case FieldType.GroupUser
                    ' "GRP:1/USR:2", "GRP:1/" or a plain group or user ID.
                    For Each lstrPart As String In rstrValue.Split("/"c)
                        If lstrPart <> "" AndAlso Not rzCache.Groups.Exists(lstrPart) AndAlso Not rzCache.Users.Exists(lstrPart) Then Return $"Unknown group or user {lstrPart}"
                    Next
                Case FieldType.CIReference
                    If rzCache.GetObjectSpec(rstrValue) Is Nothing Then Return $"Item {rstrValue} does not exist"
            End Select
            Return ""
        End Function

        ''' <summary>
        ''' Range check of a number against RangeLow/RangeHigh (bounds that do not convert are ignored).
        ''' </summary>
        Private Function CheckRange(ByVal rdblValue As Double, ByVal rzConvert As Func(Of String, Double)) As String
            Dim ldblBound As Double
            If mstrRangeLow <> "" Then
                ldblBound = SafeConvert(rzConvert, mstrRangeLow)
                If Not Double.IsNaN(ldblBound) AndAlso rdblValue < ldblBound Then Return $"{mstrName} must not be below {mstrRangeLow}"
            End If
            If mstrRangeHigh <> "" Then
                ldblBound = SafeConvert(rzConvert, mstrRangeHigh)
                If Not Double.IsNaN(ldblBound) AndAlso rdblValue > ldblBound Then Return $"{mstrName} must not be above {mstrRangeHigh}"
            End If
            Return ""
        End Function

        Private Shared Function SafeConvert(ByVal rzConvert As Func(Of String, Double), ByVal rstrValue As String) As Double
            Try
                Return rzConvert(rstrValue)
            Catch ex As Exception
                Return Double.NaN
            End Try
        End Function

        ''' <summary>
        ''' The format of a field found in any item type or link of the store, None when unknown.
        ''' </summary>
        Public Shared Function GetFieldFormat(ByVal rstrFieldID As String) As FieldFormat
            If Store.Current Is Nothing Then Return FieldFormat.None
            Dim lzDef As FieldDef = Store.Current.Cache.FindFieldDef(rstrFieldID)
            If lzDef Is Nothing Then Return FieldFormat.None
            Return lzDef.Format
        End Function

        ''' <summary>
        ''' System fields are those the server sets or owns: "FLD:A$...", "FLD:O$...", "FLD:I$...".
        ''' </summary>
        Public Shared Function IsSystemField(ByVal rstrFieldID As String) As Boolean
            If rstrFieldID Is Nothing OrElse Not rstrFieldID.StartsWith("FLD:", StringComparison.OrdinalIgnoreCase) Then Return False
            Return Not rstrFieldID.StartsWith("FLD:U$", StringComparison.OrdinalIgnoreCase)
        End Function

    End Class

    ''' <summary>
    ''' Field definitions keyed by field ID, in definition order.
    ''' </summary>
    Public Class FieldDefCollection
        Inherits IdCollection(Of FieldDef)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The union of two collections (first wins on equal IDs), e.g. item and version fields.
        ''' </summary>
        Public Sub New(ByVal rzFirst As FieldDefCollection, ByVal rzSecond As FieldDefCollection)
            For Each lzDef As FieldDef In rzFirst
                Add(lzDef)
            Next
            For Each lzDef As FieldDef In rzSecond
                Add(lzDef)
            Next
        End Sub

        Protected Overrides Function KeyOf(ByVal rzItem As FieldDef) As String
            Return rzItem.ID
        End Function

        ''' <summary>
        ''' Adds the definition unless one with the same ID is there.
        ''' </summary>
        Public Sub Add(ByVal rzFieldDef As FieldDef)
            If Not Exists(rzFieldDef.ID) Then AddItem(rzFieldDef)
        End Sub

        Default Public ReadOnly Property Item(ByVal rKey As Object) As FieldDef
            Get
                Return GetByKey(rKey)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The rule of one field of an item type or link: calculation, mandatory/read-only conditions,
    ''' validations and colour thresholds. Conditions are ExpressionEvaluator expressions.
    ''' </summary>
    Public Class FieldRule

        Private mstrFieldID As String
        Private mstrCalculationFormula As String = ""
        Private mstrMandatory As String = ""
        Private mstrReadOnly As String = ""
        Private mstrValidation As String = ""
        Private mstrValidationMessage As String = ""
        Private mstrCrossField As String = ""
        Private mstrCrossFieldMessage As String = ""
        Private mzThresholds As New ThresholdCollection

        Private Sub New(ByVal rstrFieldID As String)
            mstrFieldID = rstrFieldID
        End Sub

        ''' <summary>
        ''' From a seed &lt;Rule Field [Calculation Mandatory ReadOnly Validation ValidationMessage CrossField CrossFieldMessage]&gt; with &lt;Threshold/&gt; children.
        ''' </summary>
        Friend Sub New(ByVal rzXml As XElement)
            mstrFieldID = rzXml.@Field
            mstrCalculationFormula = If(rzXml.@Calculation, "")
            mstrMandatory = If(rzXml.@Mandatory, "")
            mstrReadOnly = If(rzXml.@ReadOnly, "")
            mstrValidation = If(rzXml.@Validation, "")
            mstrValidationMessage = If(rzXml.@ValidationMessage, "")
            mstrCrossField = If(rzXml.@CrossField, "")
            mstrCrossFieldMessage = If(rzXml.@CrossFieldMessage, "")
            mzThresholds = New ThresholdCollection(rzXml.Elements("Threshold"))
        End Sub

        ''' <summary>
        ''' An empty rule, for fields without one.
        ''' </summary>
        Public Shared Function NewSkeleton(ByVal rstrFieldID As String) As FieldRule
            Return New FieldRule(rstrFieldID)
        End Function

        Public ReadOnly Property FieldID As String
            Get
                Return mstrFieldID
            End Get
        End Property

        Public ReadOnly Property CalculationFormula As String
            Get
                Return mstrCalculationFormula
            End Get
        End Property

        Public ReadOnly Property Thresholds As ThresholdCollection
            Get
                Return mzThresholds
            End Get
        End Property

        ''' <summary>
        ''' Evaluates the calculation formula and returns the value in the storage form of the field type.
        ''' </summary>
        Public Function CalculateFieldValue(ByVal rzFieldDef As FieldDef, ByVal rzEvaluator As ExpressionEvaluator, ByVal rzFieldDefs As FieldDefCollection, ByVal rzFieldData As FieldDataCollection, ByVal rzCache As SessionCache) As String
            If mstrCalculationFormula = "" Then Return ""
            Dim lzResult As Object = rzEvaluator.Evaluate(mstrCalculationFormula, rzFieldDefs, rzFieldData)
            Select Case rzFieldDef.Type
                Case FieldDef.FieldType.Integer, FieldDef.FieldType.Hex, FieldDef.FieldType.Binary
                    Dim ldblValue As Double = ExpressionEvaluator.ToNumber(lzResult)
                    If Double.IsNaN(ldblValue) OrElse Double.IsInfinity(ldblValue) Then Return ""
                    Return CLng(Math.Round(ldblValue)).ToString(CultureInfo.InvariantCulture)
                Case FieldDef.FieldType.Float
                    Dim ldblValue As Double = ExpressionEvaluator.ToNumber(lzResult)
                    If Double.IsNaN(ldblValue) OrElse Double.IsInfinity(ldblValue) Then Return ""
                    Return ldblValue.ToString(CultureInfo.InvariantCulture)
                Case FieldDef.FieldType.Boolean
                    Return If(ExpressionEvaluator.ToBoolean(lzResult), "1", "0")
                Case Else
                    Return ExpressionEvaluator.ToText(lzResult)
            End Select
        End Function

        ''' <summary>
        ''' Checks the value on its own against the rule's validation: "" = valid, else the message.
        ''' </summary>
        Public Function ValidateInIsolation(ByVal rzEvaluator As ExpressionEvaluator, ByVal rzFieldData As FieldData) As String
            If mstrValidation = "" OrElse rzFieldData.Value = "" Then Return ""
            Dim lzValue As Object = rzEvaluator.Evaluate(mstrValidation, Function(id) If(String.Equals(id, mstrFieldID, StringComparison.OrdinalIgnoreCase), rzFieldData.Value, ""))
            If ExpressionEvaluator.ToBoolean(lzValue) Then Return ""
            Return If(mstrValidationMessage <> "", mstrValidationMessage, "The value does not meet the rule " & mstrValidation)
        End Function

        ''' <summary>
        ''' Checks the value against the other fields of the item: "" = valid, else the message.
        ''' </summary>
        Public Function ValidateCrossField(ByVal rzEvaluator As ExpressionEvaluator, ByVal rzFieldDefs As FieldDefCollection, ByVal rzFieldData As FieldDataCollection, ByVal rzItemType As ItemType, ByVal rzCache As SessionCache) As String
            If mstrCrossField = "" Then Return ""
            If rzEvaluator.IsTrue(mstrCrossField, rzFieldDefs, rzFieldData) Then Return ""
            Return If(mstrCrossFieldMessage <> "", mstrCrossFieldMessage, "The value does not meet the rule " & mstrCrossField)
        End Function

        Public Function GetXMLFormattedString() As String
            Return New XElement("Rule", New XAttribute("Field", mstrFieldID), New XAttribute("Calculation", mstrCalculationFormula),
                                New XAttribute("Mandatory", mstrMandatory), New XAttribute("ReadOnly", mstrReadOnly),
                                New XAttribute("Validation", mstrValidation), New XAttribute("CrossField", mstrCrossField)).ToString
        End Function

        ''' <summary>
        ''' Types whose value a calculation formula may set.
        ''' </summary>
        Public Shared Function IsCalculatableField(ByVal reType As FieldDef.FieldType) As Boolean
            Select Case reType
                Case FieldDef.FieldType.Integer, FieldDef.FieldType.Float, FieldDef.FieldType.Hex, FieldDef.FieldType.Binary,
                     FieldDef.FieldType.Alphanum, FieldDef.FieldType.AlphanumFixed, FieldDef.FieldType.AlphanumML, FieldDef.FieldType.Boolean
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>
        ''' True when the rule's mandatory condition holds; a field in a hidden section is never mandatory.
        ''' </summary>
        Public Shared Function IsMandatory(ByVal rzEvaluator As ExpressionEvaluator, ByVal rzRule As FieldRule, ByVal rstrFieldID As String, ByVal rzFieldDefs As FieldDefCollection, ByVal rzFieldData As FieldDataCollection, ByVal rzSection As FormSection) As Boolean
            If rzRule Is Nothing OrElse rzRule.mstrMandatory = "" Then Return False
            If rzSection IsNot Nothing AndAlso rzSection.IsHideFromForm(rzEvaluator, rzFieldDefs, rzFieldData) Then Return False
            Return rzEvaluator.IsTrue(rzRule.mstrMandatory, rzFieldDefs, rzFieldData)
        End Function

        ''' <summary>
        ''' True when the rule's read-only condition holds.
        ''' </summary>
        Public Shared Function IsReadOnly(ByVal rzEvaluator As ExpressionEvaluator, ByVal rzRule As FieldRule, ByVal rstrFieldID As String, ByVal rzFieldDefs As FieldDefCollection, ByVal rzFieldData As FieldDataCollection, ByVal rzSection As FormSection) As Boolean
            If rzRule Is Nothing OrElse rzRule.mstrReadOnly = "" Then Return False
            Return rzEvaluator.IsTrue(rzRule.mstrReadOnly, rzFieldDefs, rzFieldData)
        End Function

        ''' <summary>
        ''' The stand-in server's checks of a saved item: mandatory fields filled, validations and cross-field rules met.
        ''' Returns the messages, empty when all hold.
        ''' </summary>
        Friend Function CheckOnSave(ByVal rzEvaluator As ExpressionEvaluator, ByVal rzFieldDefs As FieldDefCollection, ByVal rzFieldData As FieldDataCollection) As List(Of String)
            Dim lzMessages As New List(Of String)
            Dim lstrValue As String = If(rzFieldData.Exists(mstrFieldID), rzFieldData(mstrFieldID).Value, "")
            Dim lstrName As String = If(rzFieldDefs.Exists(mstrFieldID), rzFieldDefs(mstrFieldID).Name, mstrFieldID)
            If mstrMandatory <> "" AndAlso lstrValue = "" AndAlso rzEvaluator.IsTrue(mstrMandatory, rzFieldDefs, rzFieldData) Then lzMessages.Add(lstrName & " must be filled in")
            If mstrValidation <> "" AndAlso lstrValue <> "" AndAlso Not rzEvaluator.IsTrue(mstrValidation, rzFieldDefs, rzFieldData) Then
                lzMessages.Add(If(mstrValidationMessage <> "", mstrValidationMessage, lstrName & " does not meet " & mstrValidation))
            End If
            If mstrCrossField <> "" AndAlso Not rzEvaluator.IsTrue(mstrCrossField, rzFieldDefs, rzFieldData) Then
                lzMessages.Add(If(mstrCrossFieldMessage <> "", mstrCrossFieldMessage, lstrName & " does not meet " & mstrCrossField))
            End If
            Return lzMessages
        End Function

    End Class

    ''' <summary>
    ''' Field rules keyed by field ID.
    ''' </summary>
    Public Class FieldRuleCollection
        Inherits IdCollection(Of FieldRule)

        Protected Overrides Function KeyOf(ByVal rzItem As FieldRule) As String
            Return rzItem.FieldID
        End Function

        Default Public ReadOnly Property Item(ByVal rKey As Object) As FieldRule
            Get
                Return GetByKey(rKey)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Colour rules, checked in order: the first whose expression holds gives the colours.
    ''' The per-field overload also offers $READONLY$ and $MANDATORY$ ("TRUE"/"FALSE") to the expressions.
    ''' </summary>
    Public Class ThresholdCollection

        Private mzRules As New List(Of Tuple(Of String, Color, Color))

        Friend Sub New()
        End Sub

        ''' <summary>
        ''' From seed &lt;Threshold Expression ForeColour BackColour/&gt; elements (HTML colours "#RRGGBB" or names).
        ''' </summary>
        Friend Sub New(ByVal rzXml As IEnumerable(Of XElement))
            For Each lzRule As XElement In rzXml
                mzRules.Add(Tuple.Create(lzRule.@Expression, ParseColour(lzRule.@ForeColour), ParseColour(lzRule.@BackColour)))
            Next
        End Sub

        Private Shared Function ParseColour(ByVal rstrColour As String) As Color
            If rstrColour Is Nothing OrElse rstrColour = "" Then Return Color.Empty
            Return ColorTranslator.FromHtml(rstrColour)
        End Function

        Public Function GetColours(ByVal rzEvaluator As ExpressionEvaluator, ByVal rzFieldDefs As FieldDefCollection, ByVal rzFieldData As FieldDataCollection) As ThresholdColours
            For Each lzRule In mzRules
                If rzEvaluator.IsTrue(lzRule.Item1, rzFieldDefs, rzFieldData) Then Return New ThresholdColours(lzRule.Item2, lzRule.Item3)
            Next
            Return New ThresholdColours(Color.Empty, Color.Empty)
        End Function

        Public Function GetColours(ByVal rzEvaluator As ExpressionEvaluator, ByVal rzFieldDef As FieldDef, ByVal rzFieldDefs As FieldDefCollection, ByVal rzFieldData As FieldDataCollection,
                                   ByVal rblnReadOnlyConditional As Boolean, ByVal rblnReadOnlySecurity As Boolean, ByVal rblnReadOnlyDisplay As Boolean, ByVal rblnMandatory As Boolean) As ThresholdColours
            Dim lzExtra As New Dictionary(Of String, String) From {
                {"$READONLY$", If(rblnReadOnlyConditional OrElse rblnReadOnlySecurity OrElse rblnReadOnlyDisplay, "TRUE", "FALSE")},
                {"$MANDATORY$", If(rblnMandatory, "TRUE", "FALSE")}}
            For Each lzRule In mzRules
                If ExpressionEvaluator.ToBoolean(rzEvaluator.Evaluate(lzRule.Item1, rzFieldDefs, rzFieldData, lzExtra)) Then Return New ThresholdColours(lzRule.Item2, lzRule.Item3)
            Next
            Return New ThresholdColours(Color.Empty, Color.Empty)
        End Function

    End Class

    ''' <summary>
    ''' Fore and back colour chosen by the thresholds; Color.Empty = no colour.
    ''' </summary>
    Public Class ThresholdColours

        Private mzFore As Color
        Private mzBack As Color

        Friend Sub New(ByVal rzFore As Color, ByVal rzBack As Color)
            mzFore = rzFore
            mzBack = rzBack
        End Sub

        Public ReadOnly Property ForeColour As Color
            Get
                Return mzFore
            End Get
        End Property

        Public ReadOnly Property BackColour As Color
            Get
                Return mzBack
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Whether a change needs a comment and/or a referenced item.
    ''' </summary>
    Public Class ReasonRule

        Private mblnCommentRequired As Boolean
        Private mblnCIRequired As Boolean

        Friend Sub New(ByVal rblnCommentRequired As Boolean, ByVal rblnCIRequired As Boolean)
            mblnCommentRequired = rblnCommentRequired
            mblnCIRequired = rblnCIRequired
        End Sub

        Public ReadOnly Property IsCommentRequired As Boolean
            Get
                Return mblnCommentRequired
            End Get
        End Property

        Public ReadOnly Property IsCIRequired As Boolean
            Get
                Return mblnCIRequired
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Holder of the data access levels (LinkSet.AccessLevel).
    ''' </summary>
    Public Class CIAttributes

        ''' <summary>
        ''' Access to an item's data: DataRead may only read, DataUpdate may also change.
        ''' </summary>
        Public Enum DataAccessLevels
            DataRead = 1
            DataUpdate = 2
        End Enum

    End Class

    ''' <summary>
    ''' Conversions between stored field values and .NET values, through the stand-in's date classes.
    ''' </summary>
    Friend Module FieldValues

        ''' <summary>
        ''' Parses a stored date, date-time (UTC) or time value.
        ''' </summary>
        Friend Function TryParse(ByVal reType As FieldDef.FieldType, ByVal rstrValue As String, ByRef rdtValue As Date) As Boolean
            Try
                Select Case reType
                    Case FieldDef.FieldType.Date
                        Dim lzDate As New WeltavelDate(rstrValue)
                        If lzDate.IsNull Then Return False
                        rdtValue = lzDate.ToDate
                    Case FieldDef.FieldType.DateTime
                        Dim lzDateTime As New WeltavelDateTime(rstrValue)
                        If lzDateTime.IsNull Then Return False
                        rdtValue = lzDateTime.ToDateAndTime()
                    Case FieldDef.FieldType.Time
                        Dim lzTime As New WeltavelTime(rstrValue)
                        If lzTime.IsNull Then Return False
                        rdtValue = New Date(1, 1, 1, lzTime.Hours, lzTime.Minutes, lzTime.Seconds)
                    Case Else
                        Return False
                End Select
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

    End Module

End Namespace
