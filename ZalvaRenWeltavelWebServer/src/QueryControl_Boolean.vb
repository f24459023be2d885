' Query control for a true/false field, shown as a two-item radio set with keys "1" (True) and "0"
' (False) that starts on True.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Data.SqlClient

Imports ZalvaRen.Weltavel.Common

Imports ZalvaRen.Wasp

Public Class QueryControl_Boolean
    Inherits QueryControl_Base

    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow)

        InitializeComponent()
    End Sub

    Friend WithEvents cboBoolean As WebRadioButtonSet

    Private Sub InitializeComponent()
        cboBoolean = New WebRadioButtonSet(Me.BrowserWindow)
        cboBoolean.AddItem(cboBoolean.Id, "1", "True")
        cboBoolean.AddItem(cboBoolean.Id, "0", "False")

        cboBoolean.Select(0)

        Me.Controls.Add(cboBoolean)
    End Sub

    ''' <summary>
    ''' The radio set is built in the constructor, so nothing is needed here, but overriding stops
    ''' the base method from throwing.
    ''' </summary>
    Protected Overrides Sub InitialiseControl(rFindButton As WebButton)

    End Sub

    Public Overrides Property Values As Strings
        Get
            Return New Strings(cboBoolean.SelectedItem.Key)
        End Get
        Set(value As Strings)
            ' Only the first entry is read: "1" selects True, and any other text, such as "0",
            ' selects False.
            If value(0) = "1" Then
                cboBoolean.SelectedItem = CType(cboBoolean.Controls(0), WebRadioButtonItem)
            Else
                cboBoolean.SelectedItem = CType(cboBoolean.Controls(1), WebRadioButtonItem)
            End If
        End Set
    End Property

    Private Sub cboBoolean_ValueChanged(sender As Object, e As EventArgs) Handles cboBoolean.SelectionChanged
        Try
            ' The selected key becomes the reported value, so ValueChanged carries "1" or "0".
            NotifyValueChange(cboBoolean.SelectedItem.Key)

        Catch jex As Exception
            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(jex))
        End Try
    End Sub

End Class
