' Reporting tree node that carries, beside the base key and text, the node's type, breadcrumb
' text, reporting column name, object id and valid link key.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Public Class ReportingTreeNode
  Inherits WebTreeNode

  Public Property Type As ReportingTreeNodeType
  Public Property BreadcrumbText As String
  Public Property ReportingDbName As String
  Public Property ObjectId As String
  Public Property ValidLinkKey As String

  Public Sub New(rKey As String, rText As String, Optional rLeaf As Boolean = False, Optional rExpanded As Boolean = False, Optional rMaskMessage As String = "", Optional rIconCls As String = "")
    MyBase.New(rKey, rText, rLeaf, rExpanded, rMaskMessage, rIconCls)
  End Sub
End Class
