''' <summary>
''' Holds WeltavelWebTemplate objects in an ArrayList. The public Add and Insert overloads pass
''' typed templates to the base list, the private Object overloads have empty bodies, and the
''' read-only default Item casts each stored entry back to WeltavelWebTemplate.
''' </summary>
Public Class TemplateList
	Inherits ArrayList
	Public Sub New()
	End Sub

	Private Overloads Sub Add(ByRef obj As Object)
	End Sub

	Public Overloads Sub Add(ByVal rzTemplate As WeltavelWebTemplate)
		MyBase.Add(rzTemplate)
	End Sub

	Private Overloads Sub Insert(ByVal index As Integer, ByRef obj As Object)
	End Sub

	Public Overloads Sub Insert(ByVal rintPos As Integer, ByVal rzTemplate As WeltavelWebTemplate)
		MyBase.Insert(rintPos, rzTemplate)
	End Sub

	Default Public Shadows ReadOnly Property Item(ByVal rintIndex As Integer) As WeltavelWebTemplate
		Get
			Return (CType(MyBase.Item(rintIndex), WeltavelWebTemplate))
		End Get
	End Property
End Class
