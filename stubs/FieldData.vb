' Part of the stand-in for the Weltavel servers and their client library: field values of items and links.
Imports System.Xml.Linq

Namespace ZalvaRen.Weltavel.Common

    ''' <summary>
    ''' The raw string value of one field of an item or link, with the value it had when read.
    ''' </summary>
    Public Class FieldData

        Private mstrFieldObjectID As String
        Private mstrValue As String
        Private mstrOriginalValue As String
        Private meAccess As geObjectAccessState

        ''' <summary>
        ''' A field holding rstrValue as its original (unchanged) value. The 4th argument is not used.
        ''' </summary>
        Public Sub New(ByVal rstrFieldID As String, ByVal rstrValue As String, ByVal reAccess As ge_AccessLevel, ByVal rzExtra As Object)
            mstrFieldObjectID = rstrFieldID
            mstrValue = If(rstrValue, "")
            mstrOriginalValue = mstrValue
            meAccess = CType(reAccess, geObjectAccessState)
        End Sub

        ''' <summary>
        ''' A copy of a field from its SerializeObject text.
        ''' </summary>
        Public Sub New(ByVal rzSerialized As SerializedObject)
            Dim lzXml As XElement = XElement.Parse(rzSerialized.ToString)
            mstrFieldObjectID = CStr(lzXml.Attribute("id"))
            meAccess = CType(CInt(lzXml.Attribute("access")), geObjectAccessState)
            mstrValue = CStr(lzXml.Element("Value"))
            mstrOriginalValue = CStr(lzXml.Element("Original"))
        End Sub

        Public ReadOnly Property FieldObjectID As String
            Get
                Return mstrFieldObjectID
            End Get
        End Property

        Public Property Value As String
            Get
                Return mstrValue
            End Get
            Set(ByVal value As String)
                mstrValue = If(value, "")
            End Set
        End Property

        Public ReadOnly Property OriginalValue As String
            Get
                Return mstrOriginalValue
            End Get
        End Property

        ''' <summary>
        ''' True while the value differs from the value read.
        ''' </summary>
        Public ReadOnly Property IsChanged As Boolean
            Get
                Return mstrValue <> mstrOriginalValue
            End Get
        End Property

        Public ReadOnly Property Access As geObjectAccessState
            Get
                Return meAccess
            End Get
        End Property

        Public Function SerializeObject() As SerializedObject
            Dim lzXml As New XElement("FieldData", New XAttribute("id", mstrFieldObjectID), New XAttribute("access", CInt(meAccess)),
                                      New XElement("Value", mstrValue), New XElement("Original", mstrOriginalValue))
            Return New SerializedObject(lzXml.ToString(SaveOptions.DisableFormatting))
        End Function

        ''' <summary>
        ''' A copy with the given access (value and original value kept).
        ''' </summary>
        Friend Function Clone(ByVal reAccess As ge_AccessLevel) As FieldData
            Dim lzCopy As New FieldData(mstrFieldObjectID, mstrOriginalValue, reAccess, Nothing)
            lzCopy.mstrValue = mstrValue
            Return lzCopy
        End Function

        ''' <summary>
        ''' Makes the current value the original one (after a save).
        ''' </summary>
        Friend Sub AcceptValue()
            mstrOriginalValue = mstrValue
        End Sub

    End Class

    ''' <summary>
    ''' The field values of an item or link, in order, keyed by field ID.
    ''' </summary>
    Public Class FieldDataCollection
        Inherits IdCollection(Of FieldData)

        Public Sub New()
        End Sub

        Protected Overrides Function KeyOf(ByVal rzItem As FieldData) As String
            Return rzItem.FieldObjectID
        End Function

        ''' <summary>
        ''' Adds a field; a field with the same ID is replaced in its place.
        ''' </summary>
        Public Sub Add(ByVal rzFieldData As FieldData)
            AddItem(rzFieldData)
        End Sub

        ''' <summary>
        ''' A field by ID, or by 1-based position; Nothing when there is none.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal rKey As Object) As FieldData
            Get
                Return GetByKey(rKey)
            End Get
        End Property

        ''' <summary>
        ''' The value of a field, "" when the field is not there.
        ''' </summary>
        Friend Function GetValue(ByVal rstrFieldID As String) As String
            Dim lzField As FieldData = Nothing
            If TryGetItem(rstrFieldID, lzField) Then Return lzField.Value
            Return ""
        End Function

        ''' <summary>
        ''' Sets a field's value, adding the field (unchanged, with the given access) when missing.
        ''' </summary>
        Friend Sub SetValue(ByVal rstrFieldID As String, ByVal rstrValue As String, ByVal reAccess As ge_AccessLevel)
            Dim lzField As FieldData = Nothing
            If TryGetItem(rstrFieldID, lzField) Then
                lzField.Value = rstrValue
            Else
                Add(New FieldData(rstrFieldID, rstrValue, reAccess, Nothing))
            End If
        End Sub

    End Class

End Namespace
