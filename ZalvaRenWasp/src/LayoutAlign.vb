''' <summary>
''' Four alignment values; end is bracketed because End is a keyword.
''' </summary>
Public Enum LayoutAlign
    begin
    [end]
    center
    stretch

End Enum
