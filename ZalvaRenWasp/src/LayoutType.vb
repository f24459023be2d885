''' <summary>
''' Eight layout kinds numbered implicitly from card 0 to center 7.
''' </summary>
Public Enum LayoutType
    card
    auto
    vbox
    hbox
    form
    fit
    float
    center

End Enum
