''' <summary>
''' Common base of WebCheckBoxSet and WebRadioButtonSet: a field whose items are its Controls.
''' </summary>
Public MustInherit Class WebItemSet : Inherits WebFormControl

    Private mControls As WebControlCollection

    ''' <summary>
    ''' An empty set; rClientType is the ComponentType name the browser builds.
    ''' </summary>
    Protected Sub New(rBrowserWindow As WebBrowserWindow, rClientType As String)
        MyBase.New(rBrowserWindow, rClientType)
        mControls = New WebControlCollection(Me)
    End Sub

    ''' <summary>
    ''' The items, in display order.
    ''' </summary>
    Public ReadOnly Property Controls As WebControlCollection
        Get
            Return mControls
        End Get
    End Property

    ''' <summary>
    ''' Disposes the items first, then the set.
    ''' </summary>
    Public Overrides Sub Dispose()
        For Each lzControl As WebControl In mControls.ToArray
            lzControl.Dispose()
        Next
        MyBase.Dispose()
    End Sub

End Class
