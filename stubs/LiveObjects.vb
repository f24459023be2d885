' Part of the stand-in for the Weltavel servers and their client library: result collections of items, links and object specs.
Imports System.Data

Namespace ZalvaRen.Weltavel.Common

    ''' <summary>
    ''' An ordered collection of live objects keyed by ObjectID; index access is 1-based.
    ''' </summary>
    Public Class LiveObjects
        Inherits IdCollection(Of LiveObject)

        Public Sub New()
        End Sub

        Protected Overrides Function KeyOf(ByVal rzItem As LiveObject) As String
            Return rzItem.ObjectID
        End Function

        ''' <summary>
        ''' Adds an object; one with the same ObjectID is replaced in its place.
        ''' </summary>
        Public Sub Add(ByVal rzObject As LiveObject)
            AddItem(rzObject)
        End Sub

        ''' <summary>
        ''' Adds all objects of another collection.
        ''' </summary>
        Public Sub Add(ByVal rzObjects As LiveObjects)
            If rzObjects Is Nothing Then Exit Sub
            For Each lzObject As LiveObject In rzObjects.mzList.ToList
                Add(lzObject)
            Next
        End Sub

        Public Sub AddIfNotPresent(ByVal rzObject As LiveObject)
            If Not Exists(rzObject.ObjectID) Then Add(rzObject)
        End Sub

        ''' <summary>
        ''' Replaces the object with the same ID, or adds it.
        ''' </summary>
        Public Sub AddOrUpdate(ByVal rzObject As WeltavelObject)
            Add(DirectCast(rzObject, LiveObject))
        End Sub

        Public Function GetLiveObject(ByVal rintIndex As Integer) As LiveObject
            Return mzList(rintIndex - 1)
        End Function

        ''' <summary>
        ''' The object with this ID, Nothing when it is not here.
        ''' </summary>
        Public Function GetLiveObject(ByVal rstrObjectID As String) As LiveObject
            Dim lzObject As LiveObject = Nothing
            TryGetItem(rstrObjectID, lzObject)
            Return lzObject
        End Function

        Public Function GetCIObject(ByVal rintIndex As Integer) As CIObject
            Return DirectCast(GetLiveObject(rintIndex), CIObject)
        End Function

        Public Function GetCIObject(ByVal rstrObjectID As String) As CIObject
            Return DirectCast(GetLiveObject(rstrObjectID), CIObject)
        End Function

        Public Function GetCIVersion(ByVal rintIndex As Integer) As CIVersion
            Return DirectCast(GetLiveObject(rintIndex), CIVersion)
        End Function

        Public Function GetCIStem(ByVal rstrObjectID As String) As CIStem
            Return DirectCast(GetLiveObject(rstrObjectID), CIStem)
        End Function

        ''' <summary>
        ''' The object spec at a position (an item is given as its spec).
        ''' </summary>
        Public Function GetObjectSpec(ByVal rintIndex As Integer) As ObjectSpec
            Dim lzObject As LiveObject = GetLiveObject(rintIndex)
            If TypeOf lzObject Is CIObject Then Return DirectCast(lzObject, CIObject).ToObjectSpec
            Return DirectCast(lzObject, ObjectSpec)
        End Function

        ''' <summary>
        ''' The kinds of items present, Or-ed.
        ''' </summary>
        Public Function GetCIObjectTypes() As CIObject.CIObjectType
            Dim leTypes As CIObject.CIObjectType = CIObject.CIObjectType.None
            For Each lzObject As LiveObject In mzList
                If TypeOf lzObject Is CIObject Then
                    leTypes = leTypes Or DirectCast(lzObject, CIObject).ObjType
                ElseIf TypeOf lzObject Is ObjectSpec Then
                    leTypes = leTypes Or DirectCast(lzObject, ObjectSpec).ObjType
                End If
            Next
            Return leTypes
        End Function

        ''' <summary>
        ''' The distinct item types of the items present.
        ''' </summary>
        Public Function GetItemTypes() As KeyList
            Dim lzTypes As New KeyList
            For Each lzObject As LiveObject In mzList
                If TypeOf lzObject Is CIObject Then
                    lzTypes.AddIfNotPresent(DirectCast(lzObject, CIObject).CIType)
                ElseIf TypeOf lzObject Is ObjectSpec Then
                    lzTypes.AddIfNotPresent(DirectCast(lzObject, ObjectSpec).CIType)
                End If
            Next
            Return lzTypes
        End Function

        ''' <summary>
        ''' The objects whose IDs are (rblnExclude: are not) in the list, in this collection's order.
        ''' </summary>
        Public Function GetSubset(ByVal rzObjectIDs As KeyList, Optional ByVal rblnExclude As Boolean = False) As LiveObjects
            Dim lzIDs As New HashSet(Of String)(rzObjectIDs, StringComparer.OrdinalIgnoreCase)
            Dim lzSubset As New LiveObjects
            For Each lzObject As LiveObject In mzList
                If lzIDs.Contains(lzObject.ObjectID) <> rblnExclude Then lzSubset.Add(lzObject)
            Next
            Return lzSubset
        End Function

        Public Sub Remove(ByVal rstrObjectID As String)
            RemoveItem(rstrObjectID)
        End Sub

        Public Sub Remove(ByVal rzObjectIDs As KeyList)
            For Each lstrObjectID As String In rzObjectIDs
                Remove(lstrObjectID)
            Next
        End Sub

        Public Sub RemoveIfExists(ByVal rzObjectIDs As KeyList)
            Remove(rzObjectIDs)
        End Sub

#Region " Tables "

        ''' <summary>
        ''' One row per object: "FLD:A$CIOBJID" (the ID), "ObjectSpec" (the item), then one text column per
        ''' field of the item types present (column name the field ID, caption its label), values
        ''' formatted for display when rblnFormatted.
        ''' </summary>
        Public Function ToDataTableForGrid(ByVal rzCache As SessionCache, ByVal rzGeneralCache As GeneralObjectCache, ByVal rblnFormatted As Boolean) As DataTable
            Dim lzTable As New DataTable("Items")
            lzTable.Columns.Add(CIObject.FLD_OBJID, GetType(String)).Caption = "ID"
            lzTable.Columns.Add("ObjectSpec", GetType(String)).Caption = "Item"
            Dim lzFields As List(Of ColumnField) = GetColumnFields(rzCache)
            For Each lzField As ColumnField In lzFields
                lzTable.Columns.Add(lzField.ID, GetType(String)).Caption = lzField.Caption
            Next
            For Each lzObject As LiveObject In mzList
                Dim lzRow As DataRow = lzTable.NewRow
                lzRow(0) = lzObject.ObjectID
                lzRow(1) = rzCache.ResolveObjectReferences(lzObject.ToString)
                If TypeOf lzObject Is CIObject Then
                    Dim lzCI As CIObject = DirectCast(lzObject, CIObject)
                    For Each lzField As ColumnField In lzFields
                        If lzCI.Fields.Exists(lzField.ID) Then lzRow(lzField.ID) = lzCI.GetDisplayValue(rzCache, lzField.ID, "", 0, rblnFormatted)
                    Next
                End If
                lzTable.Rows.Add(lzRow)
            Next
            Return lzTable
        End Function

        ''' <summary>
        ''' One row per item for charts: "ObjectIDKey" (the ID) first, then one column per field of the
        ''' item types present (caption the label): date fields as Date, numeric fields as Double,
        ''' other fields as display text (e.g. status names).
        ''' </summary>
        Public Function ToDataTableForChart(ByVal rzCache As SessionCache, ByVal rzGeneralCache As GeneralObjectCache, ByVal rblnFormatted As Boolean) As DataTable
            Dim lzTable As New DataTable("Chart")
            lzTable.Columns.Add("ObjectIDKey", GetType(String))
            Dim lzFields As List(Of ColumnField) = GetColumnFields(rzCache)
            For Each lzField As ColumnField In lzFields
                lzTable.Columns.Add(lzField.ID, lzField.ChartType).Caption = lzField.Caption
            Next
            For Each lzObject As LiveObject In mzList
                If Not TypeOf lzObject Is CIObject Then Continue For
                Dim lzCI As CIObject = DirectCast(lzObject, CIObject)
                Dim lzRow As DataRow = lzTable.NewRow
                lzRow(0) = lzCI.ObjectID
                For Each lzField As ColumnField In lzFields
                    If Not lzCI.Fields.Exists(lzField.ID) Then Continue For
                    Dim lstrRaw As String = lzCI.Fields(lzField.ID).Value
                    If lzField.ChartType Is GetType(Date) Then
                        Dim ldtValue As Date
                        If WeltavelDateTime.TryParseStored(lstrRaw, ldtValue) Then lzRow(lzField.ID) = ldtValue
                    ElseIf lzField.ChartType Is GetType(Double) Then
                        Dim ldblValue As Double
                        If Double.TryParse(lstrRaw, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, ldblValue) Then lzRow(lzField.ID) = ldblValue
                    Else
                        lzRow(lzField.ID) = lzCI.GetDisplayValue(rzCache, lzField.ID, "", 0, rblnFormatted)
                    End If
                Next
                lzTable.Rows.Add(lzRow)
            Next
            Return lzTable
        End Function

        ''' <summary>
        ''' A field shown as a table column.
        ''' </summary>
        Private Class ColumnField
            Friend ID As String
            Friend Caption As String
            Friend ChartType As Type = GetType(String)
        End Class

        ''' <summary>
        ''' The fields of the item types present (item fields for items and stems, version fields for
        ''' versions), in the order of the types' definitions; the ID field and section headings are left out.
        ''' </summary>
        Private Function GetColumnFields(ByVal rzCache As SessionCache) As List(Of ColumnField)
            Dim lzColumns As New List(Of ColumnField)
            Dim lzSeen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {CIObject.FLD_OBJID, "ObjectSpec"}
            Dim lzDone As New HashSet(Of String)
            For Each lzObject As LiveObject In mzList
                If Not TypeOf lzObject Is CIObject Then Continue For
                Dim lzCI As CIObject = DirectCast(lzObject, CIObject)
                If Not lzDone.Add(lzCI.CIType & "|" & CInt(lzCI.ObjType)) OrElse Not rzCache.CITypes.Exists(lzCI.CIType) Then Continue For
                Dim lzType As ItemType = rzCache.CITypes(lzCI.CIType)
                Dim lzDisplayItems As FormDisplayItemCollection = If(lzCI.ObjType = CIObject.CIObjectType.CIVersion, lzType.CIVDisplayItems, lzType.CIDisplayItems)
                For Each lzDef As FieldDef In lzCI.GetFieldDefs(lzType)
                    If lzDef.Type = FieldDef.FieldType.Section OrElse Not lzSeen.Add(lzDef.ID) Then Continue For
                    Dim lzColumn As New ColumnField With {.ID = lzDef.ID, .Caption = lzDef.Name}
                    If lzDisplayItems.Exists(lzDef.ID) AndAlso lzDisplayItems(lzDef.ID).LabelText <> "" Then lzColumn.Caption = lzDisplayItems(lzDef.ID).LabelText
                    Select Case lzDef.Type
                        Case FieldDef.FieldType.Date, FieldDef.FieldType.DateTime
                            lzColumn.ChartType = GetType(Date)
                        Case FieldDef.FieldType.Integer, FieldDef.FieldType.Float
                            lzColumn.ChartType = GetType(Double)
                    End Select
                    lzColumns.Add(lzColumn)
                Next
            Next
            Return lzColumns
        End Function

#End Region

    End Class

End Namespace
