''' <summary>
''' Forty-one event kinds numbered implicitly in declared order, for example Start 0, Click 4 and
''' Toggle_Off 40; the brackets escape Start and Input, and inserting a member renumbers every later
''' one.
''' </summary>
Public Enum EventType
    [Start]
    [Input]
    Paste
    PropertyChange
    Click
    Move
    Resize
    Close_Requested
    Leave
    Before_Dropdown
    Tab_Selected
    Selection_Changed
    Double_Click
    Check
    Expand
    Collapse
    Activated
    Filter_Complete
    Maximized
    Restored
    Toggle_On
    Enter_Pressed
    Ok_Pressed
    Yes_Pressed
    No_Pressed
    Cancel_Pressed
    File_Selected
    File_Uploaded
    Enter
    Link_Click
    KeyUp_Delete
    KeyUp_Ctrl_C
    KeyUp_Ctrl_V
    KeyUp_Ctrl_X
    Closed
    Progress_Set
    Grid_Columns_Changed
    FocusEnter
    FocusLeave
    Uncheck
    Toggle_Off
End Enum
