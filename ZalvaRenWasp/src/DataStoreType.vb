''' <summary>
''' Three store kinds, numbered implicitly from 0 to 2 in declared order.
''' </summary>
Public Enum DataStoreType
    GridDataStore
    TreeDataStore
    ComboBoxDataStore
End Enum
