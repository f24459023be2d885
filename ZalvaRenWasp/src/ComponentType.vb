''' <summary>
''' Implicit values count from zero (BrowserPage = 0, Textbox = 1); append new types after
''' GridColumnsReorderButton so existing numbers keep their values.
''' </summary>
Public Enum ComponentType
    BrowserPage
    Textbox       'Single line text box which does not accept line feeds
    Button
    Panel
    Form
    ComboBox
    FilterGrid
    FilterTree
    ContextMenu
    MenuItem
    Label
    Textarea        'Multiline text box which accepts line feeds
    SplitButton
    Toolbar
    Datebox
    Timebox
    TabStrip
    TabItem
    MenuSeparator
    CheckBox
    ToolbarSeparator
    RadioButtonSet
    RadioButton
    ToolbarFiller
    FilePickerButton
    FileDropPanel
    DateTimeBox
    HtmlArea
    CheckBoxSet
    Chart
    GridFilter
    CheckedMenuItem
    TreeFilter
    TabPanel
    ErrorIndicator
    DrawingSurface
    DrawingBox
    DrawingLine
    ProgressBar
    FilePasteBox
    SuperGrid
    Container
    GridColumnsReorderButton

End Enum
