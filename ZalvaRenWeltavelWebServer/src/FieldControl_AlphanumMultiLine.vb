Imports ZalvaRen.Weltavel.Common

''' <summary>
''' The Designer Partial Class for the Alpha Numeric Multiline Field Control
''' </summary>
Partial Public Class FieldControl_AlphanumMultiLine

    Public Const MINIMUM_ROWS As Integer = 1
    Public Const DEFAULT_HEIGHT_ALPHANUM As Integer = 1
    Public Const DEFAULT_HEIGHT_TEXT As Integer = 6

    Public Const DEFAULT_FONT_HEIGHT As Integer = 15
    Public Const TEXTEDITOR_HEIGHT_OVERHEAD As Integer = 6
    Public Const TEXTEDITOR_MIN_HEIGHT As Integer = 40

    ''' <summary>
    ''' Declared WithEvents so the Handles clause on AlphanumTextEditor_Leave in the other part
    ''' of this class can attach to it; the instance is created in InitializeComponent after the
    ''' base constructor runs.
    ''' </summary>
    Friend WithEvents TextEditor As Wasp.WebTextArea

    ''' <summary>
    ''' Creates the Field Control in the given Browser Window.
    ''' </summary>
    Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)

        ' This call is required by the designer.
        MyBase.New(rBrowserWindow)
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' Initialises ojects from the initialise component function of framework
    ''' </summary>
    Private Sub InitializeComponent()

        TextEditor = New Wasp.WebTextArea(MyBase.BrowserWindow)
        TextEditor.Grow = True
        Me.TextEditor.MinHeight = Wasp.Height.Absolute(50)

        Me.Controls.Add(TextEditor)
        Me.Controls.Add(Me.ErrorIndicator)
    End Sub

End Class
