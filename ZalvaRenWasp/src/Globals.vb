''' <summary>
''' Names the whole application reaches unqualified: the running WebApplication and the current
''' call's session.
''' </summary>
Partial Public Module Globals

    Private mWebApp As WebApplication

    ''' <summary>
    ''' The running application (the last one constructed).
    ''' </summary>
    Public ReadOnly Property WebApp As WebApplication
        Get
            Return mWebApp
        End Get
    End Property

    Friend Sub SetWebApp(rWebApp As WebApplication)
        mWebApp = rWebApp
    End Sub

    ''' <summary>
    ''' The session of the current call (same as UserCallContext.WebSession).
    ''' </summary>
    Public ReadOnly Property BrowserSession As WebSession
        Get
            Return UserCallContext.WebSession
        End Get
    End Property

End Module
