' Holds the condition choices offered for a query: each ConditionItem pairs a key with a field
' type and a caption, and ConditionItemCollection stores them keyed by that key. Items are added
' under their ID and read back by position or by key, with each result cast back to ConditionItem.
Imports ZalvaRen.Weltavel.Common

Public Class ConditionItemCollection
  Inherits KeyedCollectionBase

  Public Overloads Sub Add(ByRef rzItemToAdd As ConditionItem)
    ' The item's ID is the key, so lookups by string through Item(rstrKey) use the same value
    ' passed to the constructor.
    MyBase.AddItem(rzItemToAdd, rzItemToAdd.ID)
  End Sub

  Default Public Shadows ReadOnly Property Item(rintIndex As Integer) As ConditionItem
    Get
      Return DirectCast(MyBase.GetItem(rintIndex), ConditionItem)
    End Get
  End Property

  Default Public Shadows ReadOnly Property Item(rstrKey As String) As ConditionItem
    Get
      Return DirectCast(MyBase.GetItem(rstrKey), ConditionItem)
    End Get
  End Property

End Class

Public Class ConditionItem

  Private mstrDisplayText As String
  Private mstrID As String
  Private meFieldType As FieldDef.FieldType

  ''' <summary>
  ''' ID and field type are fixed here and have no setters afterwards; only DisplayText can be
  ''' changed later.
  ''' </summary>
  Public Sub New(ByVal rstrID As String, ByVal reFieldType As FieldDef.FieldType, ByVal rstrDisplayText As String)
    mstrID = rstrID
    meFieldType = reFieldType
    mstrDisplayText = rstrDisplayText
  End Sub

  Public Property DisplayText() As String
    Get
      Return mstrDisplayText
    End Get
    Set(ByVal Value As String)
      mstrDisplayText = Value
    End Set
  End Property

  Public ReadOnly Property ID() As String
    Get
      Return mstrID
    End Get
  End Property

  Public ReadOnly Property FieldType() As FieldDef.FieldType
    Get
      Return meFieldType
    End Get
  End Property

End Class
