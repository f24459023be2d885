''' <summary>
''' Shows a category name as a menu entry, built with True where the document's other menu items
''' pass False to the base constructor.
''' </summary>
Public Class MenuItem_PublishableItemCategory
   Inherits WeltavelMenuItem

   ''' <summary>
   ''' The category name is passed on unchanged as the entry's text.
   ''' </summary>
   Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rstrCategoryName As String)
      MyBase.New(rBrowserWindow, rstrCategoryName, True, Nothing)
   End Sub

   ''' <summary>
   ''' Clicking this entry does nothing.
   ''' </summary>
   Protected Overrides Sub Click_Handler(ByVal rzContextMenu As WeltavelContextMenu)
   End Sub
End Class
