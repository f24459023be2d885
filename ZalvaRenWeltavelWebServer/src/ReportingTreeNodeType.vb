''' <summary>
''' Node kinds for a reporting tree, valued zero to three in declared order.
''' </summary>
Public Enum ReportingTreeNodeType
    Dummy
    Type
    TypeVersion
    ValidLink
End Enum
