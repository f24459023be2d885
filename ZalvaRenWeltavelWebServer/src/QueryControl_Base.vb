' Base for query input controls. Initialise records the type ID, field ID and field type, clears
' the remembered value, and then calls InitialiseControl. Each subclass overrides
' InitialiseControl to build its content and overrides Values. Subclasses report user edits
' through NotifyValueChange, which raises ValueChanged only when the value differs from the last
' one reported.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Data.SqlClient

Imports ZalvaRen.Weltavel.Common

Imports ZalvaRen.Wasp

Public Class QueryControl_Base
    Inherits WebContainer

    Protected mstrTypeObjID As String
    Protected mstrFieldObjID As String

#Region "Events"
    Public Event ValueChanged(rstrValue As String)
    Public Event EnterPressed()
#End Region

#Region "Field Specifics"
    Public ReadOnly Property FieldType As FieldDef.FieldType

    ''' <summary>
    ''' The field ID given to Initialise.
    ''' </summary>
    Public ReadOnly Property FieldObjID As String
        Get
            Return mstrFieldObjID
        End Get
    End Property
#End Region

    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, LayoutType.fit)

        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()

    End Sub

    Public Sub Initialise(rstrTypeObjID As String, rstrFieldObjID As String, reFieldType As FieldDef.FieldType, rFindButton As WebButton)
        mstrTypeObjID = rstrTypeObjID
        mstrFieldObjID = rstrFieldObjID
        ' FieldType is set before InitialiseControl runs, so overrides can branch on it and read
        ' both IDs.
        _FieldType = reFieldType

        ' Resetting to empty means the next non-empty value passed to NotifyValueChange raises
        ' ValueChanged, even if it equals a value reported before this Initialise.
        mstrCurrentValue = ""

        InitialiseControl(rFindButton)
    End Sub

    Protected Overridable Sub InitialiseControl(rFindButton As WebButton)
        Throw New NotImplementedException(Me.GetType.Name & " is a subclass of QueryControl_Base and must override the InitialiseControl method")
    End Sub

    Public Overridable Property Values As Strings
        Get
            Throw New NotImplementedException(Me.GetType.Name & " is a subclass of QueryControl_Base and must override the Values property")
        End Get
        Set(value As Strings)
            Throw New NotImplementedException(Me.GetType.Name & " is a subclass of QueryControl_Base and must override the Values property")
        End Set
    End Property

    Private mstrCurrentValue As String
    Protected Sub NotifyValueChange(rstrValue As String)
        ' Repeats are suppressed: reporting "1" twice in a row raises ValueChanged once, and
        ' reporting "" straight after Initialise raises nothing.
        If rstrValue = mstrCurrentValue Then Exit Sub

        mstrCurrentValue = rstrValue
        RaiseEvent ValueChanged(mstrCurrentValue)
    End Sub

    Public Sub Focus()
        If Me.Controls.Count = 0 Then Exit Sub

        Me.Controls(0).Focus()
    End Sub

End Class
