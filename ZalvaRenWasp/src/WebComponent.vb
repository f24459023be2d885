''' <summary>
''' Root of everything shown in a browser window: controls, menus and menu items. Each component
''' has an Id unique in its window; the browser script keeps an element for it and reports the
''' user's actions on it as events.
''' </summary>
Public Class WebComponent

    Private ReadOnly mBrowserWindow As WebBrowserWindow
    Private ReadOnly mId As String
    Private mParent As WebComponent
    Private mUserData As UserDataCollection
    Private mDisposed As Boolean

    ''' <summary>
    ''' Registers the component in the window's ComponentManager under a new unique Id and
    ''' tells the browser to create it. rClientType is the ComponentType name ("Button", "Panel",
    ''' "SuperGrid" ...) or another plain name for types ComponentType lacks ("Grid", "Tree" ...).
    ''' </summary>
    Protected Sub New(rBrowserWindow As WebBrowserWindow, rClientType As String)
        mBrowserWindow = rBrowserWindow
        mId = rBrowserWindow.ComponentManager.NewId
        rBrowserWindow.ComponentManager.Add(Me)
        rBrowserWindow.QueueCommand(New ClientCommand("create", mId, rClientType, "null"))
    End Sub

    ''' <summary>
    ''' The window that owns the component.
    ''' </summary>
    Public ReadOnly Property BrowserWindow As WebBrowserWindow
        Get
            Return mBrowserWindow
        End Get
    End Property

    ''' <summary>
    ''' Element id unique in the window ("c" and a number).
    ''' </summary>
    Public ReadOnly Property Id As String
        Get
            Return mId
        End Get
    End Property

    ''' <summary>
    ''' Free caller data; never sent to the browser.
    ''' </summary>
    Public Property Tag As Object

    ''' <summary>
    ''' Keyed caller data; reading a missing key gives Nothing.
    ''' </summary>
    Public ReadOnly Property UserData As UserDataCollection
        Get
            If mUserData Is Nothing Then mUserData = New UserDataCollection
            Return mUserData
        End Get
    End Property

    ''' <summary>
    ''' The containing component, Nothing for a root control of the window or a component not
    ''' added anywhere.
    ''' </summary>
    Public ReadOnly Property Parent As WebComponent
        Get
            Return mParent
        End Get
    End Property

    ''' <summary>
    ''' Containers and menus call this when they add (rParent) or remove (Nothing) a child.
    ''' </summary>
    Friend Sub SetParent(rParent As WebComponent)
        mParent = rParent
    End Sub

    ''' <summary>
    ''' Queues {c:"set", id:Id, n:rName, v:JSON of rValue}; rName is lowerCamel ("text").
    ''' </summary>
    Protected Friend Sub SetProperty(rName As String, rValue As Object)
        mBrowserWindow.QueueCommand(New ClientCommand("set", mId, rName, Json.Encode(rValue)))
    End Sub

    ''' <summary>
    ''' Queues {c:"call", id:Id, n:rName, v:JSON array of rArgs}.
    ''' </summary>
    Protected Friend Sub CallMethod(rName As String, ParamArray rArgs() As Object)
        mBrowserWindow.QueueCommand(New ClientCommand("call", mId, rName, Json.Encode(If(rArgs, New Object() {}))))
    End Sub

    ''' <summary>
    ''' Called by NotifyEvent for the browser's event on this component. Overrides update the
    ''' server-side state from rData without queueing a "set" back, then raise their event.
    ''' The base ignores the event.
    ''' </summary>
    Protected Friend Overridable Sub HandleEvent(rEvent As EventType, rData As String)
    End Sub

    ''' <summary>
    ''' Detaches the component from its parent (or from the window's root controls), tells the
    ''' browser to remove it and unregisters it. Containers override this to dispose their
    ''' children first; a second call does nothing.
    ''' </summary>
    Public Overridable Sub Dispose()
        If mDisposed Then Return
        mDisposed = True
        DetachFromParent()
        mBrowserWindow.QueueCommand(New ClientCommand("remove", mId, "", "null"))
        mBrowserWindow.ComponentManager.Remove(Me)
        mParent = Nothing
    End Sub

    ''' <summary>
    ''' Takes the component out of the collection that holds it: the parent's Controls or Items
    ''' (through the collection's own Remove, late bound, so it keeps its own bookkeeping), or
    ''' the window's root Controls.
    ''' </summary>
    Private Sub DetachFromParent()
        If mParent Is Nothing Then
            Dim lRoots As IList = mBrowserWindow.Controls
            If lRoots IsNot Nothing AndAlso lRoots.Contains(Me) Then CObj(mBrowserWindow.Controls).Remove(Me)
            Return
        End If
        For Each strCollection As String In {"Controls", "Items"}
            Dim lList As IList = Nothing
            Try
                lList = TryCast(CallByName(mParent, strCollection, CallType.Get), IList)
            Catch ex As MissingMemberException
            End Try
            If lList IsNot Nothing AndAlso lList.Contains(Me) Then
                CObj(lList).Remove(Me)
                Exit For
            End If
        Next
    End Sub

End Class
