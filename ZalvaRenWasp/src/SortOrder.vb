''' <summary>
''' Two sort directions, ASC 0 and DESC 1, so an unset value means ascending.
''' </summary>
Public Enum SortOrder
    ASC
    DESC
    
End Enum
