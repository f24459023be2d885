Imports System.Net
Imports System.ServiceModel.Web

''' <summary>
''' All sessions of the application. A request's session is named by its WASPSESSION cookie; a
''' request without a known one gets a new session and the cookie with the reply.
''' </summary>
Public Class SessionManager

    Public Const COOKIENAME As String = "WASPSESSION"

    Private ReadOnly mSessions As New List(Of WebSession)

    ''' <summary>
    ''' Every session since the application started.
    ''' </summary>
    Public ReadOnly Property Sessions As List(Of WebSession)
        Get
            Return mSessions
        End Get
    End Property

    ''' <summary>
    ''' The session of the current WCF request: found by cookie, or created and its cookie set on
    ''' the reply. LastCall is set to now.
    ''' </summary>
    Friend Function GetSession() As WebSession
        Dim lContext As WebOperationContext = WebOperationContext.Current
        Dim strId As String = GetCookie(lContext.IncomingRequest.Headers(HttpRequestHeader.Cookie), COOKIENAME)
        Dim lSession As WebSession = Nothing
        SyncLock mSessions
            If strId <> "" Then lSession = mSessions.Find(Function(s) s.Id = strId)
            If lSession Is Nothing Then
                lSession = New WebSession(Guid.NewGuid.ToString("N"))
                mSessions.Add(lSession)
                lContext.OutgoingResponse.Headers.Add(HttpResponseHeader.SetCookie, String.Format("{0}={1}; Path=/; HttpOnly", COOKIENAME, lSession.Id))
            End If
        End SyncLock
        lSession.LastCall = Now
        Return lSession
    End Function

    ''' <summary>
    ''' The value of cookie rName in a Cookie header ("a=1; b=2"), or "".
    ''' </summary>
    Private Shared Function GetCookie(rHeader As String, rName As String) As String
        If String.IsNullOrEmpty(rHeader) Then Return ""
        For Each strPart As String In rHeader.Split(";"c)
            Dim intEquals As Integer = strPart.IndexOf("="c)
            If intEquals > 0 AndAlso strPart.Substring(0, intEquals).Trim = rName Then Return strPart.Substring(intEquals + 1).Trim
        Next
        Return ""
    End Function

End Class
