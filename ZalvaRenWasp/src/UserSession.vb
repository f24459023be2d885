''' <summary>
''' An Exception to be Raised to Communicate a problem with the Session
''' </summary>
Public Class InvalidSessionException : Inherits Exception
    Private mSessionId As String

    ''' <summary>
    ''' Creates a New Instance of an InvalidSessionException
    ''' </summary>
    Public Sub New(rSessionId As String)
        ' The session id doubles as the exception message, so logs show which session failed.
        MyBase.New(rSessionId)
        ' Kept separately so handlers read the id without parsing Message.
        mSessionId = rSessionId
    End Sub
    ''' <summary>
    ''' The Unique Identifer used to Identify the Session
    ''' </summary>
    Public ReadOnly Property SessionId As String
        Get
            SessionId = mSessionId
        End Get
    End Property
End Class
''' <summary>
''' Denotes that no Valid Session was Established
''' </summary>
Public Class NoSessionException : Inherits Exception

End Class
