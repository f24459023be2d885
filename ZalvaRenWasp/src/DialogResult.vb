''' <summary>
''' Dialog outcome values where None is 0, the default of any unset field.
''' </summary>
Public Enum DialogResult
    None
    Ok
    Cancel
    Yes
    No
    Abort
End Enum
