' Query input made of a single text box, whose text is exposed as a one-element Strings value and
' passed to the base class on each change.
Imports System.ComponentModel
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Partial Public Class QueryControl_AlphaNum
    Inherits QueryControl_Base

    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow)
        InitializeComponent()
    End Sub

    Protected Overrides Sub InitialiseControl(rFindButton As Wasp.WebButton)
        ' Pressing Enter in the text box triggers the supplied find button.
        TextEditor.EnterButton = rFindButton
    End Sub

    Public Overrides Property Values() As Strings
        Get
            Return New Strings(TextBox.Text)
        End Get
        Set(value As Strings)
            ' Only the first element is shown; any further values are ignored.
            TextBox.Text = value(0)
        End Set
    End Property

    <Category("Sub Controls"), Browsable(True)>
    Public ReadOnly Property TextBox As WebTextBox
        Get
            Return TextEditor
        End Get
    End Property

    Private Sub UltraTextEditor1_TextChanged(sender As Object, e As EventArgs) Handles TextEditor.TextChanged
        Try
            ' Each TextChanged passes the current text to the base class, and failures show a
            ' modal error.
            NotifyValueChange(TextBox.Text)
        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub
End Class
