' A button-only control, not built on FieldControl_Base, that performs a custom action on click.
' Initialise must run first. It stores the live object and field collections, then reads the
' display item's ControlFormat as "caption|expression" plus an optional plug-in class name. A
' click runs the named plug-in if one is set. Otherwise it resolves the expression against the
' current field data and either starts an email or opens a new browser window. Without a plug-in,
' the button is disabled unless the raw expression begins with one of WEB_PREFIXES.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Public Class FieldControl_CustomAction
    Inherits WebButton

    Private mzFieldDefs As FieldDefCollection
    Private mzFieldDataCollection As FieldDataCollection
    Private mzObject As LiveObject
    Private mzDisplayItem As FormDisplayItem

    Private mstrControlFormat As String
    Private mstrPlugInClassName As String

    Public Property Expression As String

    ''' <summary>
    ''' The prefixes are upper case, but every comparison against them ignores case.
    ''' </summary>
    Public ReadOnly WEB_PREFIXES() As String = {"HTTP://", "HTTPS://", "FTP://", "WWW.", "MAILTO:"}

    Private Const DEFAULT_WIDTH As Integer = 80

    '=====================================================

    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)

        MyBase.New(rBrowserWindow, Nothing)
        InitializeComponent()

    End Sub

#Region " Component Designer generated code "

    Private Sub InitializeComponent()

        'NOTE: The following procedure is required by the Web Form Designer
        Me.MaxHeight = Height.Absolute(25)

        '
        'Show Button
        '
        Me.Margins = New Margin(3, 0, 0, 0)

        Me.Text = "Go"

    End Sub

#End Region

    Public Sub Initialise(ByVal rzObject As LiveObject, ByVal rzDisplayItem As FormDisplayItem, ByVal rzFieldDefs As FieldDefCollection, ByVal rzFieldDataCollection As FieldDataCollection)

        Me.mzObject = rzObject
        Me.mzDisplayItem = rzDisplayItem
        Me.mzFieldDefs = rzFieldDefs
        Me.mzFieldDataCollection = rzFieldDataCollection

        Try

            Dim lintCtrlWidth As Integer = 0

            If (Not Me.mzDisplayItem Is Nothing) Then

                lintCtrlWidth = Me.mzDisplayItem.ControlWidth

                Me.mstrControlFormat = Me.mzDisplayItem.ControlFormat.Trim
                Dim larrParameters() As String = Me.mstrControlFormat.Split({"|"c}, 2)
                Me.Text = larrParameters(0).Trim
                Me.Expression = larrParameters(1).Trim

                Me.mstrPlugInClassName = Me.mzDisplayItem.ControlFormatSettings_GetValue(FormDisplayItem.eControlFormatSettings_GetValue.PlugInClassName)

                Me.ToolTipText = Me.mzDisplayItem.HelpText

            End If

            ' The check runs on the unresolved expression. An expression that only becomes a URL
            ' after resolution, with no literal prefix at its start, leaves the button disabled.
            If Me.mstrPlugInClassName = "" AndAlso Not Me.isExpressionBrowserCompatible() Then
                Me.Enabled = False
                Me.ToolTipText = "Action unsupported in browser"
            End If

            ' A missing or non-positive width falls back to 80, which scales to CInt(93.6) = 94.
            If lintCtrlWidth <= 0 Then lintCtrlWidth = DEFAULT_WIDTH
            Me.Width = Width.Absolute(CInt(lintCtrlWidth * 1.17F))

        Catch ex As FieldControl_InitializeException
            ' An exception that is already of the initialise type is rethrown as is. Any other
            ' exception is wrapped with the raw ControlFormat.
            Throw
        Catch ex As Exception

            Throw New FieldControl_InitializeException(Me.GetType(),
                                                       String.Format("Error Initialising Custom Action Control. Control Format:'{0}'", Me.mzDisplayItem.ControlFormat),
                                                       ex.ToString)

        End Try

    End Sub

    ''' <summary>
    ''' Compares the stored Expression, not a resolved value, with each prefix.
    ''' </summary>
    Private Function isExpressionBrowserCompatible() As Boolean

        For Each lstrPrefix In WEB_PREFIXES
            If Me.Expression.StartsWith(lstrPrefix, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next

        Return False

    End Function

    'Expression that resolves to a MAILTO / WEB_PREFIX with no email address or URL
    Private Function isExpressionEmpty(ByVal rExpression As String) As Boolean

        ' Only an exact match counts. For example, "mailto:" left on its own after resolution
        ' means there is nothing to act on.
        For Each lstrPrefix In WEB_PREFIXES
            If rExpression.Equals(lstrPrefix, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next

        Return False

    End Function

    Private Function RemoveDuplicateWebPrefix(ByVal rExpression As String) As String

        For Each lstrPrefix In WEB_PREFIXES
            If rExpression.StartsWith(String.Format("{0}{1}", lstrPrefix, lstrPrefix), StringComparison.OrdinalIgnoreCase) Then
                Return rExpression.Substring(lstrPrefix.Length)
            End If
        Next

        Return rExpression 'no duplicate

    End Function

    Private Sub ActionButton_Clicked(sender As Object, e As EventArgs) Handles Me.Clicked

        Try

            ' A configured plug-in takes precedence, and the expression is then never run.
            Select Case True

                Case Me.mstrPlugInClassName <> ""
                    Me.ExecutePlugIn()

                Case Else
                    Me.ExecuteExpression()

            End Select

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex)) 'Exception encountered during DisplayCI User Operation.

        End Try

    End Sub

    Private Sub ExecuteExpression()

        ' Declared outside the Try so the error handler can report how far resolution got. It is
        ' still "" if resolution itself failed.
        Dim lstrResolvedExpression As String = ""

        Try

            'Resolve expression and trim prefixes
            lstrResolvedExpression = ReferenceResolver.ResolveRawValues(Me.Expression, Me.mzFieldDefs, "", False, Globals.gzSession.WeltavelDb.WorkingCalendar, Globals.gzSession.User, Me.mzFieldDataCollection)
            ' The duplicate is stripped before the empty check, so "mailto:mailto:" is also
            ' treated as empty.
            lstrResolvedExpression = Me.RemoveDuplicateWebPrefix(lstrResolvedExpression)

            If Me.isExpressionEmpty(lstrResolvedExpression) Then Exit Sub

            If lstrResolvedExpression.StartsWith("MAILTO:", StringComparison.OrdinalIgnoreCase) Then
                ' The "MAILTO:" part is removed, so SendEmail gets only the remainder, for example
                ' "user@host" from "mailto:user@host".
                Me.BrowserWindow.SendEmail(lstrResolvedExpression.Substring("MAILTO:".Length))
            Else
                ' Any other resolved value, with or without a web prefix, is opened in a new
                ' window.
                Me.BrowserWindow.OpenNewWindow(lstrResolvedExpression, "_blank")
            End If

        Catch ex As Exception

            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelWebGuiError.CWG013(ex, Me.Expression, lstrResolvedExpression))

        End Try

    End Sub

    Private Sub ExecutePlugIn()

        Try

            ' An unknown plug-in name shows an error naming this display item, then returns
            ' without calling anything.
            If Not Globals.gzPlugInManager.PlugIns.Keys.Contains(Me.mstrPlugInClassName) Then
                Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelWebGuiError.CWG069("Custom Action " & Me.mzDisplayItem.ObjectID, Me.mstrPlugInClassName, Me.mstrControlFormat))
                Exit Sub
            End If

            Dim lzPlugIn As WeltavelWebPlugIn = Globals.gzPlugInManager.PlugIns.Item(Me.mstrPlugInClassName)
            ' From here on, including later clicks and the error report below, the name used is
            ' the plug-in's own Classname.
            Me.mstrPlugInClassName = lzPlugIn.Classname

            ' Only custom-action plug-ins can be called here. Any other plug-in type is reported
            ' with both its own type and the expected type.
            If Not TypeOf lzPlugIn Is WeltavelWebPlugInCustomAction Then
                Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelWebGuiError.CWG070("Custom Action " & Me.mzDisplayItem.ObjectID, Me.mstrPlugInClassName, lzPlugIn.PlugInType, GetType(WeltavelWebPlugInCustomAction).ToString))
                Exit Sub
            End If
            ' The plug-in is called with the browser window and the live object given to
            ' Initialise.
            Dim lintResult As Integer = Globals.gzPlugInManager.CallPlugIn(Me.BrowserWindow, DirectCast(lzPlugIn, WeltavelWebPlugInCustomAction), Me.mzObject)

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelWebGuiError.CWG071(ex, Me.mstrPlugInClassName, Me.mstrControlFormat)) 'Exception encountered calling the Custom Action Plug-In.

        End Try

    End Sub

End Class
