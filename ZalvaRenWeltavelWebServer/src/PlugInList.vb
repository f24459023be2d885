''' <summary>
''' Keeps plug-ins in an ArrayList and adds typed access to them. The public Add and Insert
''' overloads take a WeltavelWebPlugIn, and Item and Exists find a plug-in by its position or by its
''' class name.
''' </summary>
Public Class PlugInList
    Inherits System.Collections.ArrayList

    Private Overloads Sub Add(ByRef obj As Object)

    End Sub

    ''' <summary>
    ''' Only WeltavelWebPlugIn instances can be added through this public overload.
    ''' </summary>
    Public Overloads Sub Add(ByVal rzPlugIn As WeltavelWebPlugIn)
        MyBase.Add(rzPlugIn)
    End Sub

    Private Overloads Sub Insert(ByVal index As Integer, ByRef obj As Object)
    End Sub

    Public Overloads Sub Insert(ByVal rintPos As Integer, ByVal rzPlugIn As WeltavelWebPlugIn)
        MyBase.Insert(rintPos, rzPlugIn)
    End Sub

    Public ReadOnly Property Item(ByVal rintIndex As Integer) As WeltavelWebPlugIn
        Get
            Return MyBase.Item(rintIndex)
        End Get
    End Property

    Public ReadOnly Property Item(ByVal rstrClassName As String) As WeltavelWebPlugIn
        Get
            ' Compares upper-cased names, so case is ignored: "myns.reportplugin" finds a plug-in
            ' whose Classname is "MyNs.ReportPlugIn". The first match wins, and Nothing means none
            ' matched. rstrClassName must not be Nothing, since ToUpper is called on it.
            For Each zPlugIn As WeltavelWebPlugIn In Me
                If zPlugIn.Classname.ToUpper = rstrClassName.ToUpper Then Return zPlugIn
            Next
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Exists(ByVal rstrClassName As String) As Boolean
        Get
            ' Uses the same test as Item(String), so Exists(name) is True exactly when Item(name)
            ' is not Nothing.
            For Each zPlugIn As WeltavelWebPlugIn In Me
                If zPlugIn.Classname.ToUpper = rstrClassName.ToUpper Then Return True
            Next
            Return False
        End Get
    End Property
End Class
