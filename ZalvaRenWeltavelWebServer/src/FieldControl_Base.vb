Option Explicit On 
Option Strict On

Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp
''' <summary>
''' Base for field controls. Initialise binds the data, sets the fixed read-only flags and then
''' calls InitialiseControl. DoCrossFieldChecks re-evaluates the conditional state on each pass.
''' </summary>
Public Class FieldControl_Base
    Inherits WebContainer
    Implements IValidateControl


    Public Const SINGLE_LINE_HEIGHT As Integer = 25
    Public Const MULTIROW_LINE_HEIGHT As Integer = 17

    Protected mzDisplayItem As FormDisplayItem
    Protected mzFieldDef As FieldDef
    Protected mzFieldDefs As FieldDefCollection
    Protected mzFieldRule As FieldRule
    Protected mzFormSection As FormSection
    Protected mzFieldData As FieldData
    Protected mzFieldDataCollection As FieldDataCollection
    Protected mzObject As LiveObject
    Protected mzItemType As ItemType
    Protected mzEvaluator As ExpressionEvaluator
    Protected mzGroupsAndUserMembers As GroupMemberListCollection


    ' control state flags
    ' in this group, if any is true then the control is readonly
    Private mblnLastReadOnlyValue As Boolean = False
    ''' <summary>
    ''' Calculated, Display, Security and IsAggregate are fixed in Initialise and make up
    ''' IsReadOnly_Unconditional. Conditional and Hidden can change later.
    ''' </summary>
    Protected mblnReadOnly_Calculated As Boolean = False
    Protected mblnReadOnly_Hidden As Boolean = False
    Protected mblnReadOnly_Conditional As Boolean = False
    Protected mblnReadOnly_Display As Boolean = False
    Protected mblnReadOnly_Security As Boolean = False
    Protected mblnReadOnly_IsAggregate As Boolean = False

    ' Control modes
    Public Enum FieldControlMode As Integer
        Display = 1
        Update = 2
        Create = 3
    End Enum

    Protected meFieldControlMode As FieldControlMode

    ' they are more flags, not really state flags.
    Protected mblnMandatory As Boolean

    Public ReadOnly Property InError As Boolean = False
    Protected mValidationText As String
    Protected mblnIsValidInIsolation As Boolean

    Protected mblnMouseWheelMoved As Boolean = False
    Protected mlngMouseWheelMovedTicks As Long
    Protected mintPreWheelMoveSelectedItemIndex As Integer
    Protected mstrPreWheelMoveSelectedItemText As String
    Public Event FieldChanged As IValidateControl.FieldChangedEventHandler Implements IValidateControl.FieldChanged

    ''' <summary>
    ''' The value at Initialise. It is the baseline for IsChanged and the value shown while the
    ''' field is conditionally read-only.
    ''' </summary>
    Private mstrInitialValue As String
    ''' <summary>
    ''' Holds the user's value while the field is conditionally read-only.
    ''' </summary>
    Private mblnIsThereAPreReadOnlyValue As Boolean = False
    Private mstrPreReadOnlyValue As String = ""

    ''' <summary>
    ''' Both states draw a border this many pixels wide, red or transparent, so toggling the
    ''' indicator does not shift the content.
    ''' </summary>
    Public Const MANDATORY_INDICATOR_WIDTH As Integer = 3


    Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
        MyBase.New(rBrowserWindow, Wasp.LayoutType.hbox)
        Me.InitializeComponent()
    End Sub

    Friend WithEvents ErrorIndicator As Wasp.WebErrorIndicator

    Private Sub InitializeComponent()
        Me.ErrorIndicator = New WebErrorIndicator(Me.BrowserWindow)
    End Sub


    Public Sub Initialise(ByVal rzObject As LiveObject, ByVal rzDisplayItem As FormDisplayItem, ByVal rzFieldDef As FieldDef, ByVal rzFieldRule As FieldRule, ByVal rzHostFormSection As FormSection, ByVal rzFieldDefs As FieldDefCollection, ByVal rzFieldDataCollection As FieldDataCollection, ByVal reFieldControlMode As FieldControlMode, ByVal rzEvaluator As ExpressionEvaluator, ByVal rzGroupsAndUserMembers As GroupMemberListCollection)

        mzObject = rzObject
        mzDisplayItem = rzDisplayItem
        mzFieldDef = rzFieldDef
        mzFieldDefs = rzFieldDefs
        mzFieldRule = rzFieldRule
        mzFormSection = rzHostFormSection
        ' The data entry for this field's ID. Other members use it without a null check.
        mzFieldData = rzFieldDataCollection(mzFieldDef.ID)
        mzFieldDataCollection = rzFieldDataCollection

        If TypeOf mzObject Is CIObject Then
            Dim lzCIObject As CIObject = DirectCast(mzObject, CIObject)

            ' mzItemType is set only for a CIObject. Otherwise it stays Nothing and is passed
            ' to ValidateCrossField that way.
            mzItemType = gzSession.Cache.CITypes(lzCIObject.CIType)
        End If

        mblnReadOnly_Calculated = (mzFieldRule.CalculationFormula <> "")

        mblnReadOnly_Display = (reFieldControlMode = FieldControlMode.Display)

        ' Any access state at or below ReadOnly, in the enum's order, counts as read-only.
        mblnReadOnly_Security = mzFieldData.Access <= geObjectAccessState.geObjectAccessState_ReadOnly

        mblnReadOnly_Conditional = False

        mblnReadOnly_Hidden = False

        mblnReadOnly_IsAggregate = mzFieldDef.IsAggregate

        meFieldControlMode = reFieldControlMode

        mzEvaluator = rzEvaluator
        mzGroupsAndUserMembers = rzGroupsAndUserMembers

        ' clear field error
        mValidationText = ""
        ' should we validate in isolation or not?
        mblnIsValidInIsolation = True

        ' Taken before InitialiseControl runs, so any value a subclass normalises during setup
        ' already differs from this baseline.
        mstrInitialValue = mzFieldData.Value


        ' Clears the indicator before the subclass setup, which runs last, once every member
        ' above is assigned.
        Me.SetMandatoryIndicator(False)


        ' Set layout to display the specified etc
        Me.InitialiseControl()

    End Sub

    ''' <summary>
    ''' An unchanged value always clears the error. The rule check runs only when the field
    ''' definition check passes. The rule text is HTML-encoded before CRLF becomes &lt;BR&gt;,
    ''' so the tags survive the encoding.
    ''' </summary>
    Protected Overridable Sub ValidateInIsolation()
        ' Validate the entry, but do not check for invalidated fields
        If Me.mzFieldData.IsChanged Then
            ' validate field lengths etc
            Me.ValidationText = Me.mzFieldDef.ValidateFieldValue(mzFieldData.Value, gzSession.Cache)
            ' if data is ok, check rules
            If Me.ValidationText = "" Then
                ' check enumeration and mandatory values
                ValidationText = System.Net.WebUtility.HtmlEncode(mzFieldRule.ValidateInIsolation(mzEvaluator, mzFieldData)).Replace(vbCrLf, "<BR>")
            End If
        Else
            Me.ValidationText = ""
        End If
        Me.mblnIsValidInIsolation = (Me.ValidationText = "")
    End Sub

    ''' <summary>
    ''' Same as the overload above, but for the given data. It still uses this control's field
    ''' definition and rule.
    ''' </summary>
    Protected Overridable Sub ValidateInIsolation(ByVal rFieldData As FieldData)
        ' Validate the entry, but do not check for invalidated fields
        If rFieldData.IsChanged Then
            ' validate field lengths etc
            Me.ValidationText = Me.mzFieldDef.ValidateFieldValue(rFieldData.Value, gzSession.Cache)
            ' if data is ok, check rules
            If Me.ValidationText = "" Then
                ' check enumeration and mandatory values
                ValidationText = System.Net.WebUtility.HtmlEncode(mzFieldRule.ValidateInIsolation(mzEvaluator, rFieldData)).Replace(vbCrLf, "<BR>")
            End If
        Else
            Me.ValidationText = ""
        End If
        Me.mblnIsValidInIsolation = (Me.ValidationText = "")
    End Sub

    Private Sub ClearFieldError()
        Me.ValidationText = ""
        Me.mblnIsValidInIsolation = True
    End Sub

    ''' <summary>
    ''' Subclasses must override this and the four Set methods below, because the base versions
    ''' throw NotImplementedException.
    ''' </summary>
    Protected Overridable Sub InitialiseControl()
        Throw New NotImplementedException(Me.GetType.Name & " is a subclass of FieldControl_Base and must override the InitialiseControl method")
    End Sub

    Protected Overridable Sub SetDisplayValue()
        Throw New NotImplementedException(Me.GetType.Name & " is a subclass of FieldControl_Base and must override the SetDisplayValue method")
    End Sub

    Protected Overridable Sub SetMandatory()
        Throw New NotImplementedException(Me.GetType.Name & " is a subclass of FieldControl_Base and must override the SetMandatory method")
    End Sub

    Protected Overridable Sub SetReadOnly()
        Throw New NotImplementedException(Me.GetType.Name & " is a subclass of FieldControl_Base and must override the SetReadOnly method")
    End Sub

    Protected Overridable Sub SetThresholdColour(rzThresholdColours As ThresholdColours)
        Throw New NotImplementedException(Me.GetType.Name & " is a subclass of FieldControl_Base and must override the SetThreshold method")
    End Sub

    ''' <summary>
    ''' A colour whose ARGB equals Color.Empty's counts as unset. With both colours set the
    ''' result is "background-color:X;color:Y;", and with neither it is "".
    ''' </summary>
    Protected Function GetFieldStyle(ByVal rzThresholdColours As ThresholdColours) As String
        ' Threshold colours of the field have been changed. Apply.
        Dim lstrStyle As String = ""

        If rzThresholdColours.BackColour.ToArgb <> Drawing.Color.Empty.ToArgb Then
            lstrStyle = $"background-color:{rzThresholdColours.BackColour.ToHtmlCode};"
        End If

        If rzThresholdColours.ForeColour.ToArgb <> Drawing.Color.Empty.ToArgb Then
            lstrStyle += $"color:{rzThresholdColours.ForeColour.ToHtmlCode};"
        End If

        Return lstrStyle

    End Function


    ''' <summary>
    ''' Conditional read-only is resolved first because the calculation, thresholds and
    ''' validation below depend on it. Returns True when this pass changed the stored value
    ''' through a revert, a restore or a calculation.
    ''' </summary>
    Public Function DoCrossFieldChecks() As Boolean Implements IValidateControl.DoCrossFieldChecks
        Dim lstrFieldValue As String = Me.mzFieldData.Value

        '   readonly status, though fixed by the form author may change according to the value of other fields.
        mblnReadOnly_Conditional = FieldRule.IsReadOnly(Me.mzEvaluator, Me.mzFieldRule, Me.mzFieldRule.FieldID, Me.mzFieldDefs, Me.mzFieldDataCollection, Me.mzFormSection)

        If Me.IsReadOnly_Conditional Then
            ' The flag makes the save happen only on the transition into read-only. Without
            ' it, later passes would overwrite the saved entry with the reverted value. For
            ' example, with initial "A" and user entry "B", the field shows "A" while
            ' read-only, and "B" is restored and revalidated when the condition lifts.
            If Not mblnIsThereAPreReadOnlyValue Then
                ' revert back to the original value (or as near as we can get to it)
                mstrPreReadOnlyValue = mzFieldData.Value
                If mzFieldData.Value <> mstrInitialValue Then
                    mzFieldData.Value = mstrInitialValue
                    SetDisplayValue()
                End If
                mblnIsThereAPreReadOnlyValue = True
            End If

            ' clear field error
            Me.ClearFieldError()

        Else
            If mblnIsThereAPreReadOnlyValue Then
                If mzFieldData.Value <> mstrPreReadOnlyValue Then
                    mzFieldData.Value = mstrPreReadOnlyValue
                    SetDisplayValue()

                    ' Just some controls may only need to validate again when property is changed.  i.e. combo etc.
                    ' Others validate in isolation when set by value.
                    Me.ValidateInIsolation()

                End If
                mblnIsThereAPreReadOnlyValue = False
            End If
        End If

        Me.SetReadOnly()

        ' Set the bloody error colour of the control. Whether it is mandatory or not.
        Dim lzConditions As ThresholdColours = Nothing

        ' A calculated field is always read-only through mblnReadOnly_Calculated, so the
        ' second test is what still lets it be calculated and cross-checked. Any other
        ' read-only cause blocks both.
        If Not Me.IsReadOnly OrElse (Me.IsReadOnly_DueToCalculationOnly) Then

            ' handle calculated/progressive fields.
            ' these are read only, but can still be set via calculation formula
            ' if the field is read only due to any other reason, do not allow the value to be set
            If mzFieldRule.CalculationFormula <> "" Then
                ' calculated values, read only, can still be SET programmatically unless readonly for another reason
                ' these should only be numbers or maybe string? Don't expect of a bool?
                ' Don't want to set a new value if the value alters when the item is saved. Results in infinite recursion.
                If FieldRule.IsCalculatableField(mzFieldDef.Type) Then
                    Dim lstrNewValue As String = mzFieldRule.CalculateFieldValue(Me.mzFieldDef, Me.mzEvaluator, Me.mzFieldDefs, Me.mzFieldDataCollection, gzSession.Cache)

                    ' Assigning only on a difference keeps the return value False once the
                    ' calculation is stable.
                    If Me.mzFieldData.Value <> lstrNewValue Then
                        Me.mzFieldData.Value = lstrNewValue
                        SetDisplayValue()
                    End If
                End If
            End If
        End If

        lzConditions = Nothing
        ' mblnMandatory still holds the previous pass's result here, since it is recomputed
        ' further down.
        lzConditions = mzFieldRule.Thresholds.GetColours(Me.mzEvaluator, Me.mzFieldDef, Me.mzFieldDefs,
                                                                            Me.mzFieldDataCollection,
                                                                            Me.mblnReadOnly_Conditional,
                                                                            Me.mblnReadOnly_Security,
                                                                            Me.mblnReadOnly_Display,
                                                                            Me.mblnMandatory)

        SetThresholdColour(lzConditions)


        ' we need to perform some checks even if the field is readonly,
        ' because of the global nature of these "read-only" field names


        '   this check can only be done once external data has been received
        '   rather than leave them with the field, run them higher.
        If Not Me.IsReadOnly OrElse (Me.IsReadOnly_DueToCalculationOnly) Then

            ' if this is a valid (new) value then perform the more complex checks
            If Me.mblnIsValidInIsolation Then
                ' Runs only after the isolation checks passed, so an isolation error is never
                ' replaced by a cross-field message. mblnIsValidInIsolation is left as it was.
                Me.ValidationText = System.Net.WebUtility.HtmlEncode(mzFieldRule.ValidateCrossField(Me.mzEvaluator, mzFieldDefs, mzFieldDataCollection, mzItemType, gzSession.Cache)).Replace(vbCrLf, "<BR>")
            End If
        End If

        ' set field mandatory status for next time
        Me.mblnMandatory = Not Me.IsReadOnly AndAlso FieldRule.IsMandatory(Me.mzEvaluator, Me.mzFieldRule, Me.mzFieldRule.FieldID, Me.mzFieldDefs, Me.mzFieldDataCollection, Me.mzFormSection)


        ' set  field colours (in case this field is changed,
        ' the colour must still be set (in case the field is unchanged))
        SetMandatory()

        ' Compared with the snapshot taken on entry.
        Return Me.mzFieldData.Value <> lstrFieldValue

    End Function

    ''' <summary>
    ''' Does nothing for a non-WebControl argument, or when no panel is found within range.
    ''' </summary>
    Public Sub SetFocusToHostPanel(ByVal rzControl As Object)
        '   if the Control is being binned, then it does not have
        '   The hosting Panel as its parent.
        '   If it is the last field to focus (had the focus when
        '   the form was submitted), some other control will be highlighted
        '   in its place. This should be prevented.
        If TypeOf rzControl Is WebControl Then

            Dim lzFieldControl As WebControl = DirectCast(rzControl, WebControl)

            Dim lzParentPanel As WebContainerControl = Me.GetParentPanel(lzFieldControl)

            If Not (lzParentPanel Is Nothing) Then lzParentPanel.Focus()
        End If

    End Sub

    Public Function GetParentPanel(ByVal rzControl As Object) As WebContainerControl
        If TypeOf rzControl Is WebControl Then

            Dim lzControl As WebControl = DirectCast(rzControl, WebControl)

            Return GetParentPanel(lzControl, 1)
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' The control itself and up to eight ancestors are checked, after which Nothing is
    ''' returned. Each parent is cast with DirectCast, so a parent that is not a WebControl
    ''' throws InvalidCastException.
    ''' </summary>
    Private Function GetParentPanel(ByVal rzControl As WebControl, ByVal rintLevel As Integer) As WebContainerControl
        '   if the Control is being binned, then it does not have
        '   The hosting Panel as its parent.
        '   If it is the last field to focus (had the focus when
        '   the form was submitted), some other control will be highlighted
        '   in its place. This should be prevented.

        '   Check some given levels then give up
        If rzControl Is Nothing Then
            Return Nothing
        End If

        If TypeOf rzControl Is WebContainerControl Then
            Return DirectCast(rzControl, WebContainerControl)
        End If

        If rintLevel <= 8 Then
            If rzControl.Parent Is Nothing Then
                Return Nothing
            End If

            Return GetParentPanel(DirectCast(rzControl.Parent, WebControl), rintLevel + 1)
        End If

        Return Nothing

    End Function

    Public Function GetParentForm(ByVal rzControl As Object) As WebForm
        If TypeOf rzControl Is WebControl Then

            Dim lzControl As WebControl = DirectCast(rzControl, WebControl)

            Return GetParentForm(lzControl, 1)
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Same walk and limit as GetParentPanel, looking for a WebForm instead.
    ''' </summary>
    Private Function GetParentForm(ByVal rzControl As WebControl, ByVal rintLevel As Integer) As WebForm
        '   if the Control is being binned, then it does not have
        '   The hosting Panel as its parent.
        '   If it is the last field to focus (had the focus when
        '   the form was submitted), some other control will be highlighted
        '   in its place. This should be prevented.

        '   Check some given levels then give up
        If rzControl Is Nothing Then
            Return Nothing
        End If

        If TypeOf rzControl Is WebForm Then
            Return DirectCast(rzControl, WebForm)
        End If

        If rintLevel <= 8 Then
            If rzControl.Parent Is Nothing Then
                Return Nothing
            End If

            Return GetParentForm(DirectCast(rzControl.Parent, WebControl), rintLevel + 1)
        End If

        Return Nothing

    End Function
    Public Overridable ReadOnly Property IsMandatoryFieldCompleted As Boolean Implements IValidateControl.IsMandatoryFieldCompleted
        Get
            If Me.mblnMandatory = False Then Return True

            Return (Me.mzFieldData.Value <> "")
        End Get
    End Property

    Public Property ValidationText As String Implements IValidateControl.ValidationText
        Get
            Return Me.mValidationText
        End Get
        Set(ByVal value As String)
            ' An unchanged message returns early, so the indicator, InError and SetErrorState
            ' update only on an actual change. InError is True whenever the text is non-empty.
            If value = Me.mValidationText Then Exit Property

            Me.mValidationText = value

            ' set field error state
            Me.ErrorIndicator.ErrorMessage = Me.mValidationText

            ' set the provider error condition (whether a string is returned)
            Me._InError = (Me.mValidationText <> "")

            ' set the background yellow to show their is an error. Do this here so validators pick up the correct value.
            SetErrorState(InError)

        End Set

    End Property

    Public Overridable Sub SetErrorState(ByVal rInError As Boolean)
        ' implemented in subclasses
        ' sets the error state ui of the edit field.
    End Sub

    ''' <summary>
    ''' Only sets the flag. IsReadOnly reflects it at once, but the control shows it only after
    ''' the next SetReadOnly, which DoCrossFieldChecks calls.
    ''' </summary>
    Public Property IsHidden As Boolean
        Get
            Return Me.mblnReadOnly_Hidden
        End Get
        Set(ByVal value As Boolean)
            If Me.mblnReadOnly_Hidden = value Then Exit Property
            Me.mblnReadOnly_Hidden = value

        End Set

    End Property

    ''' <summary>
    ''' Compares strings against the value captured in Initialise. Subclasses may compare
    ''' differently.
    ''' </summary>
    Public Overridable ReadOnly Property IsChanged As Boolean Implements IValidateControl.IsChanged
        Get
            ' a readonly field is never flagged as "changed"
            If Me.IsReadOnly_Unconditional Then
                Return False
            End If

            Return Me.mzFieldData.Value <> mstrInitialValue
        End Get

    End Property

    Public ReadOnly Property IsReadOnly As Boolean Implements IValidateControl.IsReadOnly
        Get
            Return IsReadOnly_Unconditional OrElse IsReadOnly_Conditional
        End Get

    End Property


    Public Function IsReadOnly_Unconditional() As Boolean
        Return mblnReadOnly_Display OrElse mblnReadOnly_Security OrElse mblnReadOnly_IsAggregate OrElse mblnReadOnly_Calculated

    End Function

    Public Function IsReadOnly_Conditional() As Boolean
        Return Me.mblnReadOnly_Conditional OrElse Me.mblnReadOnly_Hidden

    End Function

    ''' <summary>
    ''' True only when the calculation formula is the sole reason the field is read-only.
    ''' </summary>
    Public Function IsReadOnly_DueToCalculationOnly() As Boolean
        If Not Me.mblnReadOnly_Calculated Then Return False

        ' if the field is read only due to any other reason, do not allow the value to be set
        If Me.IsReadOnly_Conditional Then Return False
        If Me.mblnReadOnly_Display OrElse Me.mblnReadOnly_Security Then Return False
        If Me.mblnReadOnly_IsAggregate Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Raised with Nothing as the event arguments.
    ''' </summary>
    Protected Sub NotifyFieldChanged()
        RaiseEvent FieldChanged(Me, Nothing)
    End Sub

    Protected Sub SetMandatoryIndicator(rblnMandatory As Boolean)
        If rblnMandatory Then
            Me.SetStyle($"border-left: {MANDATORY_INDICATOR_WIDTH}px solid red;")
        Else
            Me.SetStyle($"border-left: {MANDATORY_INDICATOR_WIDTH}px solid transparent;")
        End If

    End Sub

End Class

''' <summary>
''' The type passed in is shown as "Collection type". The field controls pass their own type.
''' </summary>
Public Class FieldControl_InitializeException
    Inherits Exception
    Public Sub New(ByRef rzCollectionType As Type, ByVal rstrDesc As String, ByVal rstrExceptionText As String)
        MyBase.New("Exception Initialising Field Control" & ControlChars.CrLf _
                & ControlChars.Tab & "Collection type:" & ControlChars.Tab & ControlChars.Tab & rzCollectionType.Name & ControlChars.CrLf _
                & ControlChars.Tab & "Error Description:" & ControlChars.Tab & ControlChars.Tab & rstrDesc & ControlChars.CrLf _
                & "Evaluation Exception: " & ControlChars.CrLf & rstrExceptionText & ControlChars.CrLf & ControlChars.CrLf)

    End Sub
End Class
