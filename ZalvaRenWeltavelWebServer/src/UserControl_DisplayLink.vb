' Shows one relationship (a CILink) in display, create or update mode, with a toolbar holding
' header text, Save, Cancel and a More actions menu above a scrollable area for the item form.
' Either public Initialise overload sets the link, by looking it up by id or by taking it
' directly, then hands off to the private Initialise. That method picks a display form from the
' plug-ins, or falls back to a standard one, and feeds it the inherited link definition's fields,
' rules, sections and display items. The form is initialised, populated, then added, and
' ObjectInitialised fires last. Save only validates through the form and raises CreatedOrUpdated;
' Cancel closes the enclosing Form_DisplayLink.
Imports ZalvaRen
Imports ZalvaRen.Weltavel
Imports ZalvaRen.Weltavel.Common
Imports System.Linq
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.UI

Public Class UserControl_DisplayLink
    Inherits WebPanel

#Region " Designer Code "

    ''' <summary>
    ''' The vbox layout stacks the toolbar above DisplayArea, which takes the remaining height
    ''' through Flex = 1.
    ''' </summary>
    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, LayoutType.vbox)

        'This call is required by the Web Form Designer.
        InitializeComponent()

    End Sub

    Friend WithEvents Toolbar As WebToolbar
    Friend WithEvents HeaderLabel As WebHtmlArea
    Friend WithEvents SaveButton As WebButton
    Friend WithEvents CancelButton As WebButton
    Friend WithEvents ActionsButton As WebButton
    Friend WithEvents DisplayArea As WebContainer

    Private Sub InitializeComponent()

        DisplayTitle = False


        Toolbar = New WebToolbar(BrowserWindow, LayoutType.hbox)
        Controls.Add(Toolbar)

        HeaderLabel = New WebHtmlArea(BrowserWindow, False)
        HeaderLabel.UserClass = "weltavel-header-label"
        Toolbar.Controls.Add(HeaderLabel)

        mzDisplayItemActionContextMenu = New CIListViewContextMenu(BrowserWindow)
        ActionsButton = New WebButton(BrowserWindow, mzDisplayItemActionContextMenu)
        ActionsButton.Text = "More"
        ActionsButton.Dock = DockArea.Right
        ActionsButton.Margins = New Wasp.Margin(5)
        Toolbar.Controls.Add(ActionsButton)

        CancelButton = New WebButton(BrowserWindow, Nothing)
        CancelButton.Text = "Cancel"
        CancelButton.Dock = DockArea.Right
        CancelButton.Margins = New Wasp.Margin(5)
        CancelButton.ToolTipText = "Cancel"
        CancelButton.IconCls = "x-fa fa-times"
        Toolbar.Controls.Add(CancelButton)

        SaveButton = New WebButton(BrowserWindow, Nothing)
        SaveButton.Text = "Save"
        SaveButton.Dock = DockArea.Right
        SaveButton.Margins = New Wasp.Margin(5)
        SaveButton.ToolTipText = "Save & Close"
        SaveButton.MaskMessage = "Saving..."
        SaveButton.IconCls = "weltavel-icon-actionSave"
        Toolbar.Controls.Add(SaveButton)

        DisplayArea = New WebContainer(BrowserWindow, LayoutType.vbox)
        DisplayArea.Width = Width.Percentage(100)
        DisplayArea.Flex = 1
        DisplayArea.Scrollable = True
        Controls.Add(DisplayArea)
    End Sub

#End Region


    ''' <summary>
    ''' Raised only after the form has been populated and added to DisplayArea, so handlers see a
    ''' ready display.
    ''' </summary>
    Public Shadows Event ObjectInitialised(sender As Object, rLink As CILink)

#Region "Public Properties"
    ''' <summary>
    ''' Raised only by UpdateOrCreate, and only once field validation has passed.
    ''' </summary>
    Public Event CreatedOrUpdated(sender As Object)

    ''' <summary>
    ''' Read-only outside the class; Initialise writes the backing fields _Mode and _Link directly.
    ''' </summary>
    Public ReadOnly Property Mode As DisplayMode
    Public ReadOnly Property Link As CILink
#End Region


#Region "Constructors"


#Region "Initialise"
    ''' <summary>
    ''' Initialses a new form based on the id of an object.
    ''' </summary>
    ''' <param name="rstrObjID">The parent object id.</param>
    ''' <param name="reMode">The mode of the form - create, update, display.</param>
    ''' <param name="rzErr">Reference to the error object.</param>
    ''' <returns>0 for success. Populates error object on failure.</returns>
    ''' <remarks></remarks>
    Public Function Initialise(ByVal rstrObjID As String, ByVal reMode As DisplayMode, ByRef rzErr As ErrorInfo) As Integer

        ' GetCILink fills _Link through its ByRef argument. Codes above 4 count as failure: 4
        ' carries on to the display, 5 returns at once.
        Dim lnRtn As Integer = gzSession.GetCILink(rstrObjID, _Link, rzErr)
        If lnRtn > 4 Then Return lnRtn
        Return Initialise(reMode, rzErr)

    End Function


    ''' <summary>
    ''' Initialses a new form based on an existing CI object.
    ''' </summary>
    ''' <param name="rzLink">The CI object we want to display.</param>
    ''' <param name="reMode">The mode of the form - create, update, display.</param>
    ''' <param name="rzErr">Reference to the error object.</param>
    ''' <returns>0 for success. Populates error object on failure.</returns>
    ''' <remarks></remarks>
    Public Function Initialise(ByVal rzLink As CILink, ByVal reMode As DisplayMode, ByRef rzErr As ErrorInfo) As Integer

        _Link = rzLink
        Return Initialise(reMode, rzErr)

    End Function

    ''' <summary>
    ''' Intercal function to initialise the display from an existing CIObject.
    ''' </summary>
    ''' <param name="reMode"></param>
    ''' <param name="rzErr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Initialise(ByVal reMode As DisplayMode, ByRef rzErr As ErrorInfo) As Integer

        Dim lnRtn As Integer
        Try

            ' Mode must be stored before Initialise_ButtonsAndVariableText and the form calls
            ' below, which read Mode rather than reMode.
            _Mode = reMode


            'Load AFTER we know what the link is, so we can correctly work out which link version etc...

            For Each lzPlugIn As WeltavelWebPlugIn In gzPlugInManager.PlugIns.Values
                ' Each plug-in that supports this user, link and mode overwrites mzDisplayControl,
                ' so with several supporters the last one enumerated wins.
                If TypeOf lzPlugIn Is WeltavelWebPlugInItemDisplay Then
                    Dim lzDisplay As WeltavelWebPlugInItemDisplay = CType(lzPlugIn, WeltavelWebPlugInItemDisplay)
                    If lzDisplay.IsSupporting(gzSession.User, gzSession.MemberPrivileges, Link, reMode) Then
                        mzDisplayControl = lzDisplay.GetNewForm(BrowserWindow, Link, reMode)
                    End If
                End If
            Next

            ' No plug-in accepted the link, so the standard item display is used.
            If mzDisplayControl Is Nothing Then
                mzDisplayControl = New UserControl_ItemDisplayStandard(BrowserWindow, True)
            End If

            Dim lzFields As FieldDefCollection = Nothing
            Dim lzFieldRules As FieldRuleCollection = Nothing
            Dim lzSections As FormSectionCollection = Nothing
            Dim lzDisplayItems As FormDisplayItemCollection = Nothing
            Dim lstrVersionText As String = ""

            Dim lzLink As CILink = Link
            ' The ValidLink's LinkObjectID resolves, with inheritance, to the Link definition that
            ' supplies the title texts, fields, rules, sections and display items.
            Dim lzValidLink As ValidLink = gzSession.Cache.ValidLinks(lzLink.ValidLinkObjectID)
            Dim lzActualLink As Link = gzSession.Cache.Links.GetInheritedLink(lzValidLink.LinkObjectID)

            ' HeaderLabel takes the title before Initialise_ButtonsAndVariableText appends the
            ' mode suffix to TitleHtml.
            TitleHtml = BuildLinkMenuText(gzSession, lzLink, lzActualLink)
            HeaderLabel.Html = TitleHtml
            lzFields = lzActualLink.Fields
            lzFieldRules = lzActualLink.FieldRules
            lzSections = lzActualLink.Sections
            lzDisplayItems = lzActualLink.DisplayItems
            lstrVersionText = "Link: " & lzActualLink.ObjectID & "(" & lzActualLink.ToString() & ") ValidLink:" & lzValidLink.ObjectID

            ' The form must be initialised with the definition before Populate is called on it.
            mzDisplayControl.Initialise(Mode, Link, lzFields, lzFieldRules, lzSections, lzDisplayItems, lstrVersionText, Nothing)

            Initialise_ButtonsAndVariableText()


            ' On a code above 4 the method returns before the form is added, the context menu is
            ' set or ObjectInitialised is raised.
            lnRtn = mzDisplayControl.Populate(Nothing, rzErr)
            If lnRtn > 4 Then Return lnRtn

            DisplayArea.Controls.Add(mzDisplayControl)

            mzDisplayItemActionContextMenu.ReQueryToRefreshLiveObjectsBeforePrintOrReport = False

            RaiseEvent ObjectInitialised(Me, Link)


            ' A link in create mode is not added to the recent items; display and update modes add
            ' its ObjectID.
            If Mode <> DisplayMode.Create Then gzSession.RecentItemsList.Add(Link.ObjectID)

            ' Initial focus is set only in the editable modes.
            If Mode <> DisplayMode.Display Then
                mzDisplayControl.SetInitialFocus()
            End If

        Catch ex As Exception
            ' Any exception becomes an error entry, and its return code is returned in place of
            ' RC.
            Return rzErr.AddError(WeltavelWebGuiError.CWG012(ex))
        End Try

        ' Returns rzErr.RC, so codes up to 4 recorded by GetCILink or Populate still reach the
        ' caller on the success path.
        Return rzErr.RC

    End Function

    ''' <summary>
    ''' Display hides both Save and Cancel; Create and Update show Save and leave Cancel visible as
    ''' built. A mode outside these three leaves the title and buttons unchanged.
    ''' </summary>
    Private Sub Initialise_ButtonsAndVariableText()

        Select Case Mode
            Case DisplayMode.Display
                TitleHtml += " - Display Relationship"
                SaveButton.Visible = False
                CancelButton.Visible = False

            Case DisplayMode.Create
                TitleHtml += " - Create Relationship"
                SaveButton.Visible = True

            Case DisplayMode.Update
                TitleHtml += " - Update Relationship"
                SaveButton.Visible = True
        End Select

    End Sub

    ''' <summary>
    ''' Builds "Source &lt;i&gt;direction text&lt;/i&gt; Target" HTML; an empty object id becomes
    ''' "&lt;New&gt;", otherwise the object spec is coloured in display style.
    ''' </summary>
    Public Shared Function BuildLinkMenuText(rSession As UI.Session, rzCILink As CILink, zLink As Link) As String
        Dim lstrSourceObjectID As String = rzCILink.SourceObjectID
        Dim lstrTargetObjectID As String = rzCILink.TargetObjectID

        Dim lstrSource As String = ""
        If lstrSourceObjectID = "" Then
            lstrSource = "<New>"
        Else
            lstrSource = GetColouredObjectSpec(rSession.Cache.GetObjectSpec(lstrSourceObjectID), DisplayMode.Display)

        End If
        Dim lstrTarget As String = ""
        If lstrTargetObjectID = "" Then
            lstrTarget = "<New>"
        Else
            lstrTarget = GetColouredObjectSpec(rSession.Cache.GetObjectSpec(lstrTargetObjectID), DisplayMode.Display)
        End If
        Dim lstrDirectionText As String = ""

        ' Any direction other than Forward takes the link's BackwardText.
        If rzCILink.Direction = ValidLink.Direction.Forward Then
            lstrDirectionText = zLink.ForwardText
        Else
            lstrDirectionText = zLink.BackwardText
        End If

        Return String.Format("{0} <i>{1}</i> {2}", lstrSource, lstrDirectionText, lstrTarget)
    End Function

#End Region


#End Region

    Private mzDisplayControl As UserControl_ItemDisplayBase

    Private mzDisplayItemActionContextMenu As CIListViewContextMenu

    ''' <summary>
    ''' Rebuilds the actions menu before every dropdown so it matches the current mode. Link is
    ''' declared as CILink, so any non-Nothing link takes the first branch; a Nothing link falls to
    ''' Case Else.
    ''' </summary>
    Private Sub mnuActions_Click(sender As Object, e As EventArgs) Handles ActionsButton.Before_Dropdown
        Try
            Dim leComponent As CIListViewContextMenu.ParentComponent = Nothing

            Select Case True
                Case TypeOf Link Is CILink
                    Select Case Mode
                        Case DisplayMode.Create
                            leComponent = CIListViewContextMenu.ParentComponent.FormDisplayItem_LinkCreate
                        Case DisplayMode.Update
                            leComponent = CIListViewContextMenu.ParentComponent.FormDisplayItem_LinkUpdate
                        Case DisplayMode.Display
                            leComponent = CIListViewContextMenu.ParentComponent.FormDisplayItem_LinkDisplay
                    End Select
                Case Else
                    Select Case Mode
                        Case DisplayMode.Create
                            leComponent = CIListViewContextMenu.ParentComponent.FormDisplayItem_CICreate
                        Case DisplayMode.Update
                            leComponent = CIListViewContextMenu.ParentComponent.FormDisplayItem_CIUpdate
                        Case DisplayMode.Display
                            leComponent = CIListViewContextMenu.ParentComponent.FormDisplayItem_CIDisplay
                    End Select
            End Select

            ' An unrecognised mode leaves leComponent as Nothing when the menu is built.
            mzDisplayItemActionContextMenu.BuildMenu_FromCIObject(Link, leComponent)

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub


#Region "User Actions"
    ''' <summary>
    ''' Display mode never reports changes; other modes ask the form, which exists only after
    ''' Initialise has run.
    ''' </summary>
    Public Function IsUnsavedChanges() As Boolean
        If Mode = DisplayMode.Display Then Return False
        Return mzDisplayControl.IsChanged()
    End Function

#End Region



    Private Enum eReportOutputAction
        Print = 0
        Report = 1
    End Enum


#Region "Button Handlers"

    ''' <summary>
    ''' Exceptions are shown in a modal error form rather than passed to the browser window.
    ''' </summary>
    Private Sub Save_Click(sender As Object, e As EventArgs) Handles SaveButton.Clicked
        Try
            UpdateOrCreate()

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub


    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles CancelButton.Clicked
        Try
            CloseParentWindow()

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try

    End Sub


    ''' <summary>
    ''' Walks up the parent chain and closes the first Form_DisplayLink ancestor; if none is found,
    ''' nothing happens.
    ''' </summary>
    Private Sub CloseParentWindow()

        Dim lzControl As WebControl = Me
        Do While lzControl.Parent IsNot Nothing
            If TypeOf lzControl.Parent Is Form_DisplayLink Then
                CType(lzControl.Parent, Form_DisplayLink).Close()
                Return
            End If
            lzControl = lzControl.Parent
        Loop

    End Sub

#End Region


    Public Sub UpdateOrCreate()

        Dim lstrErrorMsg As String = ""

        ' ValidateFields fills lstrErrorMsg by reference, and that text is shown to the user when
        ' validation fails.
        If mzDisplayControl.ValidateFields(lstrErrorMsg) = False Then
            BrowserWindow.MsgBox("Error", lstrErrorMsg)
            Exit Sub
        End If

        ' Nothing is written here; listeners to CreatedOrUpdated receive the panel as sender.
        RaiseEvent CreatedOrUpdated(Me)
    End Sub


End Class
