''' <summary>
''' Contract for a validating control that raises FieldChanged with validation text and reports
''' changed, mandatory, read-only and cross-field check state.
''' </summary>
Public Interface IValidateControl

    Event FieldChanged(sender As IValidateControl, e As FieldEventArgs)


   Function DoCrossFieldChecks() As Boolean


    Property ValidationText As String

    ReadOnly Property IsChanged As Boolean

    ReadOnly Property IsMandatoryFieldCompleted As Boolean

    ReadOnly Property IsReadOnly As Boolean


End Interface


 Public Structure FieldEventArgs
        Public ValidationText As String
    End Structure
