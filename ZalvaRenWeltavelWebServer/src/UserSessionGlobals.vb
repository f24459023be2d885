Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.UI

Public Class UserSessionGlobals

    Public Session As Session
    Public Settings As WeltavelWebUserSettings
    Public UpdateHandlers As List(Of IUpdateHandler)

    Public Shared Function GetUserGlobals() As UserSessionGlobals

        ' One instance per web session, stored under "Globals" and created on first access.
        Dim zUserGlobals As UserSessionGlobals = CType(UserCallContext.WebSession.UserData.Get("Globals"), UserSessionGlobals)
        If zUserGlobals Is Nothing Then

            ' A new instance starts with Session, Settings and UpdateHandlers all set to Nothing,
            ' so they must be assigned before use.
            zUserGlobals = New UserSessionGlobals()
            ' The instance is stored before it is returned, so later calls in the same web session
            ' share it instead of building another.
            UserCallContext.WebSession.UserData("Globals") = zUserGlobals

        End If

        Return zUserGlobals

    End Function

End Class
