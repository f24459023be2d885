' Part of the stand-in for the Weltavel servers and their client library: base objects, object specs and selections.

Namespace ZalvaRen.Weltavel.Common

    ''' <summary>
    ''' Every object with an ID (items, links, cache objects, publishable items). The ID prefix tells the kind.
    ''' </summary>
    Public MustInherit Class WeltavelObject

        Private mstrObjectID As String = ""

        Protected Sub New()
        End Sub

        Protected Sub New(ByVal rstrObjectID As String)
            mstrObjectID = If(rstrObjectID, "")
        End Sub

        ''' <summary>
        ''' The object's ID ("" while an item is not saved). Set inside the library only.
        ''' </summary>
        Public Property ObjectID As String
            Get
                Return mstrObjectID
            End Get
            Friend Set(ByVal value As String)
                mstrObjectID = If(value, "")
            End Set
        End Property

        ''' <summary>
        ''' The kind of object, from the ID prefix.
        ''' </summary>
        Public ReadOnly Property WeltavelObjectType As WeltavelObjectType
            Get
                Return ObjectID.GetWeltavelObjectTypeFromObjectId()
            End Get
        End Property

        ''' <summary>
        ''' The display text (may hold object references resolved by SessionCache.ResolveObjectReferences).
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ObjectID
        End Function

    End Class

    ''' <summary>
    ''' Anything exposing field values.
    ''' </summary>
    Public Interface IAccessFields
        ReadOnly Property Fields As FieldDataCollection
    End Interface

    ''' <summary>
    ''' Anything exposing link sets.
    ''' </summary>
    Public Interface IAccessLinkSets
        ReadOnly Property LinkSets As LinkSetCollection
    End Interface

    ''' <summary>
    ''' A data object (item, link or object spec) with its fields and link sets.
    ''' </summary>
    Public MustInherit Class LiveObject
        Inherits WeltavelObject

        ''' <summary>
        ''' Value format for CIObject.GetValue.
        ''' </summary>
        Public Enum Format
            HtmlFormatted = 1
        End Enum

        Private ReadOnly mzFields As New FieldDataCollection
        Private ReadOnly mzLinkSets As New LinkSetCollection

        Protected Sub New(ByVal rstrObjectID As String)
            MyBase.New(rstrObjectID)
        End Sub

        Public ReadOnly Property Fields As FieldDataCollection
            Get
                Return mzFields
            End Get
        End Property

        ''' <summary>
        ''' Link sets by valid link key (empty for links and object specs).
        ''' </summary>
        Public ReadOnly Property LinkSets As LinkSetCollection
            Get
                Return mzLinkSets
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The identity of an item: ID, type, kind, status and display text.
    ''' </summary>
    Public Class ObjectSpec
        Inherits LiveObject

        Private ReadOnly mstrCIType As String
        Private ReadOnly meObjType As CIObject.CIObjectType
        Private ReadOnly mstrStatus As String
        Private ReadOnly mstrText As String

        Friend Sub New(ByVal rstrObjectID As String, ByVal rstrCIType As String, ByVal reObjType As CIObject.CIObjectType, ByVal rstrStatus As String, ByVal rstrText As String)
            MyBase.New(rstrObjectID)
            mstrCIType = rstrCIType
            meObjType = reObjType
            mstrStatus = If(rstrStatus, "")
            mstrText = rstrText
        End Sub

        Public ReadOnly Property CIType As String
            Get
                Return mstrCIType
            End Get
        End Property

        Public ReadOnly Property ObjType As CIObject.CIObjectType
            Get
                Return meObjType
            End Get
        End Property

        ''' <summary>
        ''' Status object ID, "" when none (stems).
        ''' </summary>
        Public ReadOnly Property Status As String
            Get
                Return mstrStatus
            End Get
        End Property

        ''' <summary>
        ''' "{type ID} [Name]" (versions "{type ID} [Name-Version]").
        ''' </summary>
        Public Overrides Function ToString() As String
            Return mstrText
        End Function

    End Class

    ''' <summary>
    ''' A selection of objects (1-based), handed to plug-ins and context menus.
    ''' </summary>
    Public Class WeltavelObjects
        Inherits ListCollectionBase(Of WeltavelObject)

        Public Sub New()
        End Sub

        Public Sub Add(ByVal rzObject As WeltavelObject)
            mzList.Add(rzObject)
        End Sub

        Public ReadOnly Property KeyList As KeyList
            Get
                Dim lzKeys As New KeyList
                For Each lzObject As WeltavelObject In mzList
                    lzKeys.Add(lzObject.ObjectID)
                Next
                Return lzKeys
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As WeltavelObject
            Get
                Return mzList(rintIndex - 1)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The reason given with a change: a comment and the referenced items.
    ''' </summary>
    Public Class ReasonInfo

        Private ReadOnly mstrReasonText As String
        Private ReadOnly mzReasonCIInfos As System.Collections.ICollection

        Public Sub New(ByVal rstrReasonText As String, ByVal rzReasonCIInfos As System.Collections.ICollection)
            mstrReasonText = If(rstrReasonText, "")
            mzReasonCIInfos = If(rzReasonCIInfos, New System.Collections.ArrayList)
        End Sub

        Public ReadOnly Property ReasonText As String
            Get
                Return mstrReasonText
            End Get
        End Property

        Public ReadOnly Property ReasonCIInfos As System.Collections.ICollection
            Get
                Return mzReasonCIInfos
            End Get
        End Property

    End Class

End Namespace
