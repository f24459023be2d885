' Part of the stand-in for the Weltavel servers and their client library: the client session (connect, logon, users and groups).
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports ZalvaRen.Weltavel.Common

Namespace ZalvaRen.Weltavel.UI

    ''' <summary>
    ''' A client session: Connect opens the in-process store (the servers' stand-in) and records the server names;
    ''' Logon checks user and password against the store; afterwards the session holds the user, the metadata cache
    ''' and the per-session lists, and makes every data call. Calls return 0 (ok), 1-4 (warning) or above 4 (failure)
    ''' and put their messages into the ErrorInfo.
    ''' </summary>
    Partial Public Class Session

        Public Event WeltavelObjectUpdate(ByVal reAction As ObjectAction, ByVal rstrObjID As String, ByVal rzUpdatedObject As WeltavelObject)

        Private mzStore As Common.Store
        Private mstrUpdateServer As String = ""
        Private mintUpdatePort As Integer
        Private mstrQueryServer As String = ""
        Private mintQueryPort As Integer
        Private mstrIndexingServer As String = ""
        Private mintIndexingPort As Integer
        Private mstrReportingServer As String = ""
        Private mintReportingPort As Integer
        Private mstrUserID As String = ""
        Private mstrAuthenticatedUserID As String = ""
        Private mblnWindowsAuthentication As Boolean
        Private mstrSessionID As String = ""
        Private mblnElevatedAdminMode As Boolean
        Private mzWeltavelDb As WeltavelDb
        Private mzClipboard As WeltavelClipboard
        Private mzRecentItems As RecentItemsList
        Private mzReadPermitted As ReadPermittedBucketsAndItemTypes

        Public Sub New()
        End Sub

#Region " Connect and logon "

        ''' <summary>
        ''' Records the server names and ports and opens the in-process store (loading its seed on the first connect).
        ''' </summary>
        Public Function Connect(ByVal rstrUpdateServer As String, ByVal rintUpdatePort As Integer, ByVal rstrQueryServer As String, ByVal rintQueryPort As Integer,
                                ByVal rstrIndexingServer As String, ByVal rintIndexingPort As Integer, ByVal rstrReportingServer As String, ByVal rintReportingPort As Integer,
                                ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            If String.IsNullOrWhiteSpace(rstrUpdateServer) Then
                Return rzErr.AddError(WeltavelError.CIS001("No update server is configured"))
            End If
            Try
                mzStore = Common.Store.Open()
            Catch ex As Exception
                Return rzErr.AddError(WeltavelError.CIM001(ex))
            End Try
            mstrUpdateServer = rstrUpdateServer
            mintUpdatePort = rintUpdatePort
            mstrQueryServer = If(rstrQueryServer, "")
            mintQueryPort = rintQueryPort
            mstrIndexingServer = If(rstrIndexingServer, "")
            mintIndexingPort = rintIndexingPort
            mstrReportingServer = If(rstrReportingServer, "")
            mintReportingPort = rintReportingPort
            ' The reporting database server runs in the process once a session has connected with its host and port.
            ReportingServer.Start(mstrReportingServer, mintReportingPort, mzStore)
            Return rzErr.RC
        End Function

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return mzStore IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property IsLoggedIn As Boolean
            Get
                Return mstrUserID <> ""
            End Get
        End Property

        ''' <summary>
        ''' Logs on to the database with user name and password.
        ''' </summary>
        Public Function Logon(ByVal rstrDbID As String, ByVal rstrUser As String, ByVal rstrPassword As String, ByVal rstrCacheMode As String, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            Dim lzUser As User = Nothing
            Dim lintRC As Integer = Authenticate(rstrUser, rstrPassword, lzUser, rzErr)
            If lintRC > WeltavelError.RC_Warning Then Return lintRC
            mblnWindowsAuthentication = False
            Return OpenDatabase(rstrDbID, lzUser, rzErr)
        End Function

        ''' <summary>
        ''' The stand-in for Windows (domain) sign-in: accepts a user of the store by logon name and password.
        ''' LogonAuthenticatedUser then opens the database for that user.
        ''' </summary>
        Public Function LogonDomain(ByVal rstrUser As String, ByVal rstrPassword As String, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            Dim lzUser As User = Nothing
            Dim lintRC As Integer = Authenticate(rstrUser, rstrPassword, lzUser, rzErr)
            If lintRC > WeltavelError.RC_Warning Then Return lintRC
            mstrAuthenticatedUserID = lzUser.ObjectID
            mblnWindowsAuthentication = True
            Return lintRC
        End Function

        ''' <summary>
        ''' Opens the database for the user signed in by LogonDomain.
        ''' </summary>
        Public Function LogonAuthenticatedUser(ByVal rstrDbID As String, ByVal rstrCacheMode As String, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            If Not IsConnected Then Return rzErr.AddError(WeltavelError.CIS001("LogonAuthenticatedUser"))
            If mstrAuthenticatedUserID = "" Then Return rzErr.AddError(WeltavelError.CIS002("No user has signed in", "LogonDomain must succeed first"))
            Return OpenDatabase(rstrDbID, mzStore.Cache.Users(mstrAuthenticatedUserID), rzErr)
        End Function

        ''' <summary>
        ''' Finds the enabled user with this logon name and password; one message for every failure.
        ''' </summary>
        Private Function Authenticate(ByVal rstrUser As String, ByVal rstrPassword As String, ByRef rzUser As User, ByVal rzErr As ErrorInfo) As Integer
            If Not IsConnected Then Return rzErr.AddError(WeltavelError.CIS001("Logon"))
            SyncLock mzStore.SyncRoot
                rzUser = mzStore.Cache.Users.GetUserFromUserID(If(rstrUser, "").Trim)
                Dim lstrPassword As String = Nothing
                If rzUser Is Nothing OrElse Not mzStore.Passwords.TryGetValue(rzUser.ObjectID, lstrPassword) OrElse lstrPassword <> If(rstrPassword, "") Then
                    Return rzErr.AddError(WeltavelError.CIS002("Logon failed: unknown user or wrong password", "User: " & rstrUser))
                End If
                If Not rzUser.IsEnabled OrElse rzUser.AccessLevel = User.eAccessLevel.None Then
                    Return rzErr.AddError(WeltavelError.CIS002("Logon failed: this user may not log on", "User: " & rstrUser))
                End If
            End SyncLock
            Return 0
        End Function

        Private Function OpenDatabase(ByVal rstrDbID As String, ByVal rzUser As User, ByVal rzErr As ErrorInfo) As Integer
            Dim lzDb As New WeltavelDb(mzStore)
            If Not String.Equals(If(rstrDbID, ""), lzDb.DBID, StringComparison.OrdinalIgnoreCase) Then
                Return rzErr.AddError(WeltavelError.CIS002($"Logon failed: unknown database '{rstrDbID}'", "The store holds database " & lzDb.DBID))
            End If
            If IsLoggedIn Then
                ' A new logon on the same session ends the previous one's updates.
                SyncLock mzStore.SyncRoot
                    mzStore.ReleaseLocks(mstrSessionID)
                End SyncLock
            End If
            mzWeltavelDb = lzDb
            mstrUserID = rzUser.ObjectID
            mstrSessionID = Guid.NewGuid.ToString("N")
            mblnElevatedAdminMode = False
            mzClipboard = New WeltavelClipboard(Me)
            mzRecentItems = New RecentItemsList
            mzReadPermitted = New ReadPermittedBucketsAndItemTypes(Me)
            Return rzErr.RC
        End Function

        ''' <summary>
        ''' Ends the logon: items this session had out for update are released.
        ''' </summary>
        Public Sub Logout()
            If Not IsLoggedIn Then Exit Sub
            SyncLock mzStore.SyncRoot
                mzStore.ReleaseLocks(mstrSessionID)
            End SyncLock
            mstrUserID = ""
            mstrAuthenticatedUserID = ""
            mstrSessionID = ""
            mblnElevatedAdminMode = False
            mzWeltavelDb = Nothing
            mzClipboard = Nothing
            mzRecentItems = Nothing
            mzReadPermitted = Nothing
        End Sub

        Public Sub Disconnect()
            Logout()
            mzStore = Nothing
        End Sub

        ''' <summary>
        ''' True when the user signed in through LogonDomain (no password change then).
        ''' </summary>
        Public ReadOnly Property UseWindowsAuthentication As Boolean
            Get
                Return mblnWindowsAuthentication
            End Get
        End Property

#End Region

#Region " Session state "

        ''' <summary>
        ''' The store of the connection (for the session's data calls).
        ''' </summary>
        Friend ReadOnly Property Store As Common.Store
            Get
                Return mzStore
            End Get
        End Property

        Public ReadOnly Property Cache As SessionCache
            Get
                Return If(mzStore Is Nothing, Nothing, mzStore.Cache)
            End Get
        End Property

        Public ReadOnly Property WeltavelDb As WeltavelDb
            Get
                Return mzWeltavelDb
            End Get
        End Property

        ''' <summary>
        ''' The logged-on user (the current record of the cache), Nothing when not logged on.
        ''' </summary>
        Public ReadOnly Property User As User
            Get
                If Not IsLoggedIn Then Return Nothing
                Return mzStore.Cache.Users(mstrUserID)
            End Get
        End Property

        Public ReadOnly Property MemberPrivileges As MemberPrivileges
            Get
                If Not IsLoggedIn Then Return Nothing
                Return New MemberPrivileges(mstrUserID, mzStore.Cache.Groups)
            End Get
        End Property

        Public ReadOnly Property WeltavelClipboard As WeltavelClipboard
            Get
                Return mzClipboard
            End Get
        End Property

        Public ReadOnly Property RecentItemsList As RecentItemsList
            Get
                Return mzRecentItems
            End Get
        End Property

        Public ReadOnly Property ReadPermittedBucketsAndItemTypes As ReadPermittedBucketsAndItemTypes
            Get
                Return mzReadPermitted
            End Get
        End Property

        ''' <summary>
        ''' Unique per logon; activities record it.
        ''' </summary>
        Public ReadOnly Property SessionID As String
            Get
                Return mstrSessionID
            End Get
        End Property

        ''' <summary>
        ''' Administrator override (all status changes, relaxed link rules); only an administrator can turn it on.
        ''' </summary>
        Public Property IsElevatedAdminMode As Boolean
            Get
                Return mblnElevatedAdminMode
            End Get
            Set(ByVal value As Boolean)
                mblnElevatedAdminMode = value AndAlso User IsNot Nothing AndAlso User.IsAdministrator
            End Set
        End Property

        Public ReadOnly Property ServerDisplayName As String
            Get
                Return $"Update server {mstrUpdateServer}:{mintUpdatePort} (in-process stand-in)"
            End Get
        End Property

        Public ReadOnly Property QueryServerDisplayName As String
            Get
                Return $"Query server {mstrQueryServer}:{mintQueryPort} (in-process stand-in)"
            End Get
        End Property

        Public ReadOnly Property IndexingServerDisplayName As String
            Get
                If mstrIndexingServer = "" Then Return "No indexing server"
                Return $"Indexing server {mstrIndexingServer}:{mintIndexingPort} (in-process stand-in)"
            End Get
        End Property

        Public ReadOnly Property ReportingServerDisplayName As String
            Get
                If mstrReportingServer = "" Then Return "No reporting server"
                Return $"Reporting server {mstrReportingServer}:{mintReportingPort} ({If(ReportingServer.Current Is Nothing, "not running", "in-process stand-in")})"
            End Get
        End Property

        ''' <summary>
        ''' "" = no full-text server configured.
        ''' </summary>
        Public ReadOnly Property IndexingServerName As String
            Get
                Return mstrIndexingServer
            End Get
        End Property

        ''' <summary>
        ''' Raises WeltavelObjectUpdate for a change made through this session.
        ''' </summary>
        Friend Sub RaiseObjectUpdate(ByVal reAction As ObjectAction, ByVal rstrObjectID As String, ByVal rzObject As WeltavelObject)
            RaiseEvent WeltavelObjectUpdate(reAction, rstrObjectID, rzObject)
        End Sub

#End Region

#Region " Groups, users, privileges and passwords "

        ''' <summary>
        ''' All groups for an administrator, else the groups where the user holds the publisher role (ROL:$PUBLISHER).
        ''' </summary>
        Public Function GetGroupsICanPublishTo() As GroupCollection
            Dim lzResult As New GroupCollection
            If Not IsLoggedIn Then Return lzResult
            For Each lzGroup As Group In mzStore.Cache.Groups
                If User.IsAdministrator OrElse (lzGroup.Members.ContainsKey(mstrUserID) AndAlso lzGroup.Members(mstrUserID).Contains(Role.PUBLISHER)) Then lzResult.Add(lzGroup)
            Next
            Return lzResult
        End Function

        ''' <summary>
        ''' The workflow groups the user is a member of.
        ''' </summary>
        Public Function GetWorkflowGroupsIBelongTo() As GroupCollection
            Dim lzResult As New GroupCollection
            If Not IsLoggedIn Then Return lzResult
            For Each lzGroup As Group In mzStore.Cache.Groups
                If lzGroup.IsWorkflow AndAlso lzGroup.Members.ContainsKey(mstrUserID) Then lzResult.Add(lzGroup)
            Next
            Return lzResult
        End Function

        ''' <summary>
        ''' The groups where the member holds at least one role.
        ''' </summary>
        Public Function GetGroupsMemberHasRoleOn(ByVal rstrMemberObjID As String, ByRef rzGroups As GroupCollection, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            If Not IsLoggedIn Then Return rzErr.AddError(WeltavelError.CIS001("GetGroupsMemberHasRoleOn"))
            rzGroups = New GroupCollection
            For Each lzGroup As Group In mzStore.Cache.Groups
                If lzGroup.Members.ContainsKey(rstrMemberObjID) AndAlso lzGroup.Members(rstrMemberObjID).Count > 0 Then rzGroups.Add(lzGroup)
            Next
            Return rzErr.RC
        End Function

        Public Function GetGroupsAndUserMembers(ByRef rzGroups As GroupMemberListCollection, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            If Not IsLoggedIn Then Return rzErr.AddError(WeltavelError.CIS001("GetGroupsAndUserMembers"))
            rzGroups = New GroupMemberListCollection
            For Each lzGroup As Group In mzStore.Cache.Groups
                rzGroups.Add(New GroupMemberList(lzGroup))
            Next
            Return rzErr.RC
        End Function

        Public Function GetMemberPrivileges(ByVal rstrMemberObjID As String, ByRef rzPrivileges As MemberPrivileges, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            If Not IsLoggedIn Then Return rzErr.AddError(WeltavelError.CIS001("GetMemberPrivileges"))
            If Not mzStore.Cache.Users.Exists(rstrMemberObjID) Then Return rzErr.AddError(WeltavelError.CIS003(rstrMemberObjID))
            rzPrivileges = New MemberPrivileges(rstrMemberObjID, mzStore.Cache.Groups)
            Return rzErr.RC
        End Function

        ''' <summary>
        ''' Saves the contact details of a user (the user's own record, or any record for an administrator). An
        ''' administrator's rzPrivileges also set the user's group memberships and roles.
        ''' </summary>
        Public Function UpdateUser(ByVal rzUser As User, ByVal rzPrivileges As MemberPrivileges, ByVal rzReason As ReasonInfo, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            If Not IsLoggedIn Then Return rzErr.AddError(WeltavelError.CIS001("UpdateUser"))
            Dim lzUpdated As User
            SyncLock mzStore.SyncRoot
                Dim lzStored As User = mzStore.Cache.Users(rzUser.ObjectID)
                If lzStored Is Nothing Then Return rzErr.AddError(WeltavelError.CIS003(rzUser.ObjectID))
                If lzStored.ObjectID <> mstrUserID AndAlso Not User.IsAdministrator Then Return rzErr.AddError(WeltavelError.CIS004("You may only change your own user details", rzUser.ObjectID))
                lzUpdated = lzStored.WithEdits(rzUser)
                mzStore.Cache.Users.AddItem(lzUpdated)
                If rzPrivileges IsNot Nothing AndAlso User.IsAdministrator Then
                    For Each lzGroup As Group In mzStore.Cache.Groups
                        Dim lzMembership As GroupMembership = rzPrivileges.GroupMemberships.FirstOrDefault(Function(m) String.Equals(m.GroupObjectID, lzGroup.ObjectID, StringComparison.OrdinalIgnoreCase))
                        If lzMembership Is Nothing Then
                            lzGroup.Members.Remove(rzUser.ObjectID)
                        Else
                            lzGroup.Members(rzUser.ObjectID) = New KeyList(lzMembership.Roles)
                        End If
                    Next
                End If
            End SyncLock
            RaiseObjectUpdate(ObjectAction.Update, lzUpdated.ObjectID, lzUpdated)
            Return rzErr.RC
        End Function

        ''' <summary>
        ''' Changes a password: the user's own (the old password must match) or, for an administrator, anyone's.
        ''' </summary>
        Public Function SetPassword(ByVal rstrUserObjID As String, ByVal rstrOldPassword As String, ByVal rstrNewPassword As String, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            If Not IsLoggedIn Then Return rzErr.AddError(WeltavelError.CIS001("SetPassword"))
            SyncLock mzStore.SyncRoot
                If Not mzStore.Cache.Users.Exists(rstrUserObjID) Then Return rzErr.AddError(WeltavelError.CIS003(rstrUserObjID))
                Dim lblnOwn As Boolean = String.Equals(rstrUserObjID, mstrUserID, StringComparison.OrdinalIgnoreCase)
                If Not lblnOwn AndAlso Not User.IsAdministrator Then Return rzErr.AddError(WeltavelError.CIS004("You may only change your own password", rstrUserObjID))
                Dim lstrCurrent As String = ""
                mzStore.Passwords.TryGetValue(rstrUserObjID, lstrCurrent)
                If lblnOwn AndAlso lstrCurrent <> If(rstrOldPassword, "") Then Return rzErr.AddError(WeltavelError.CIS005("The current password is not correct", "User: " & rstrUserObjID))
                If String.IsNullOrEmpty(rstrNewPassword) Then Return rzErr.AddError(WeltavelError.CIS005("The new password must not be empty", "User: " & rstrUserObjID))
                mzStore.Passwords(mzStore.Cache.Users(rstrUserObjID).ObjectID) = rstrNewPassword
            End SyncLock
            Return rzErr.RC
        End Function

        ''' <summary>
        ''' The status and configuration of the (stand-in) servers.
        ''' </summary>
        Public Function GetSystemInfo(ByRef rzInfo As WeltavelSystemInfo, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            If Not IsLoggedIn Then Return rzErr.AddError(WeltavelError.CIS001("GetSystemInfo"))
            rzInfo = New WeltavelSystemInfo(mzStore.SeedPath, New ServerConfigInfo(mstrUpdateServer, mintUpdatePort), mstrIndexingServer <> "")
            Return rzErr.RC
        End Function

#End Region

    End Class

End Namespace

Namespace ZalvaRen.Weltavel.Common

    ''' <summary>
    ''' The connected database: its ID and description from the seed, the item library folder, the main database
    ''' (the in-memory store) and the reporting database when the stand-in's reporting server runs. Full-text search
    ''' runs in the process, so the database is indexed.
    ''' </summary>
    Public Class WeltavelDb

        Private mzStore As Store
        Private mzMainDb As DbConnectionInfo
        Private mzReportingDb As DbConnectionInfo
        Private mzCalendar As New WorkingCalendar

        Friend Sub New(ByVal rzStore As Store)
            mzStore = rzStore
            mzMainDb = New DbConnectionInfo("seed=" & rzStore.SeedPath, "InProcess", "InMemory")
            If ReportingServer.Current IsNot Nothing Then mzReportingDb = New DbConnectionInfo(ReportingServer.Current.ConnectionString, "SqlClient", "SqlServer")
        End Sub

        Public ReadOnly Property DBID As String
            Get
                Return mzStore.Seed.Element("Database").@ID
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return If(mzStore.Seed.Element("Database").@Description, "")
            End Get
        End Property

        ''' <summary>
        ''' The schema level of this client library.
        ''' </summary>
        Public Shared Function GetSchemaLevel() As Integer
            Return 1
        End Function

        Public ReadOnly Property IsIndexed As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The full-text index is kept in memory: no folder.
        ''' </summary>
        Public Function GetIndexDir() As String
            Return ""
        End Function

        Public ReadOnly Property IsReportingDbEnabled As Boolean
            Get
                Return mzReportingDb IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' The reporting database (SqlClient connection string of the stand-in's reporting server), Nothing when none runs.
        ''' </summary>
        Public ReadOnly Property ReportingDb As DbConnectionInfo
            Get
                Return mzReportingDb
            End Get
        End Property

        Public ReadOnly Property MainDb As DbConnectionInfo
            Get
                Return mzMainDb
            End Get
        End Property

        Public ReadOnly Property ItemLibrary As String
            Get
                Return mzStore.ItemLibraryDirectory
            End Get
        End Property

        Public Function GetItemLibrary() As String
            Return mzStore.ItemLibraryDirectory
        End Function

        ''' <summary>
        ''' No plug-in master folder in the stand-in.
        ''' </summary>
        Public ReadOnly Property PluginsMasterDir As String
            Get
                Return ""
            End Get
        End Property

        Public ReadOnly Property WorkingCalendar As WorkingCalendar
            Get
                Return mzCalendar
            End Get
        End Property

    End Class

    ''' <summary>
    ''' How a database is reached.
    ''' </summary>
    Public Class DbConnectionInfo

        Friend Sub New(ByVal rstrConnectionString As String, ByVal rstrConnectionType As String, ByVal rstrDBType As String)
            ConnectionString = rstrConnectionString
            ConnectionType = rstrConnectionType
            DBType = rstrDBType
        End Sub

        Public ReadOnly Property ConnectionString As String
        Public ReadOnly Property ConnectionType As Object
        Public ReadOnly Property DBType As Object

        Public ReadOnly Property Unicode As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The table name as SQL refers to it.
        ''' </summary>
        Public Function GetTableRef(ByVal rstrTable As String) As String
            Return "[" & rstrTable & "]"
        End Function

    End Class

    ''' <summary>
    ''' Direct SQL access to the reporting database through SqlClient (Connect fails when there is none).
    ''' </summary>
    Public Class DBAccessor

        Public Enum ConnectionMode
            SqlClient
        End Enum

        Private mzDb As DbConnectionInfo
        Private mzConnection As SqlConnection

        Public Sub New(ByVal rzDb As DbConnectionInfo, ByVal reMode As ConnectionMode)
            mzDb = rzDb
        End Sub

        Public Function Connect(ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            If mzDb Is Nothing Then Return rzErr.AddError(WeltavelError.CIS001("No reporting database is configured"))
            Try
                mzConnection = New SqlConnection(mzDb.ConnectionString)
                mzConnection.Open()
            Catch ex As Exception
                mzConnection = Nothing
                Return rzErr.AddError(WeltavelError.CIM001(ex))
            End Try
            Return rzErr.RC
        End Function

        Public Sub Disconnect(ByRef rzErr As ErrorInfo)
            If mzConnection Is Nothing Then Exit Sub
            mzConnection.Close()
            mzConnection = Nothing
        End Sub

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return mzConnection IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property Connection As SqlConnection
            Get
                Return mzConnection
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Items copied by the user, to link them later (1-based).
    ''' </summary>
    Public Class WeltavelClipboard

        Private mzSession As ZalvaRen.Weltavel.UI.Session
        Private mzItems As New List(Of CIObject)

        Friend Sub New(ByVal rzSession As ZalvaRen.Weltavel.UI.Session)
            mzSession = rzSession
        End Sub

        ''' <summary>
        ''' Adds an item (replacing an earlier copy of it).
        ''' </summary>
        Public Sub Add(ByVal rzCI As CIObject)
            mzItems.RemoveAll(Function(c) c.ObjectID = rzCI.ObjectID)
            mzItems.Add(rzCI)
        End Sub

        ''' <summary>
        ''' Reads the items and adds them; items that cannot be read are reported in rzErr.
        ''' </summary>
        Public Function Add(ByVal rzObjIDs As KeyList, ByRef rzErr As ErrorInfo) As Integer
            If rzErr Is Nothing Then rzErr = New ErrorInfo
            For Each lstrObjID As String In rzObjIDs
                Dim lzCI As CIObject = Nothing
                If mzSession.GetCI(lstrObjID, lzCI, rzErr, ge_CIDetail.SimpleWithFields, False, False, Nothing) <= WeltavelError.RC_Warning AndAlso lzCI IsNot Nothing Then Add(lzCI)
            Next
            Return rzErr.RC
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return mzItems.Count
            End Get
        End Property

        Public Sub EmptyClipboard()
            mzItems.Clear()
        End Sub

        Public Function GetCIObject(ByVal rintIndex As Integer) As CIObject
            Return mzItems(rintIndex - 1)
        End Function

        Public Function GetCIObjects() As LiveObjects
            Dim lzResult As New LiveObjects
            For Each lzCI As CIObject In mzItems
                lzResult.Add(lzCI)
            Next
            Return lzResult
        End Function

    End Class

    ''' <summary>
    ''' The object IDs the user used most recently, newest first (at most 100).
    ''' </summary>
    Public Class RecentItemsList

        Private Const MAX_ITEMS As Integer = 100
        Private mzItems As New List(Of String)

        Public Sub Add(ByVal rstrObjID As String)
            If String.IsNullOrEmpty(rstrObjID) Then Exit Sub
            mzItems.RemoveAll(Function(s) String.Equals(s, rstrObjID, StringComparison.OrdinalIgnoreCase))
            mzItems.Insert(0, rstrObjID)
            If mzItems.Count > MAX_ITEMS Then mzItems.RemoveAt(MAX_ITEMS)
        End Sub

        Public Sub Add(ByVal rzObjIDs As KeyList)
            For Each lstrObjID As String In rzObjIDs
                Add(lstrObjID)
            Next
        End Sub

        Public Function GetRecentItems(ByVal rintHowMany As Integer) As KeyList
            Return New KeyList(mzItems.Take(Math.Max(rintHowMany, 0)))
        End Function

    End Class

    ''' <summary>
    ''' What the session's user may read: administrators everything; others the buckets and item types without
    ''' ReadGroups in the seed and those whose ReadGroups hold a group the user is a member of.
    ''' </summary>
    Public Class ReadPermittedBucketsAndItemTypes

        Private mzSession As ZalvaRen.Weltavel.UI.Session

        Friend Sub New(ByVal rzSession As ZalvaRen.Weltavel.UI.Session)
            mzSession = rzSession
        End Sub

        Public Function IsUserAllowedToViewBucket(ByVal rstrBucketID As String) As Boolean
            Dim lzBucket As Bucket = mzSession.Cache.Buckets(rstrBucketID)
            Return lzBucket IsNot Nothing AndAlso IsPermitted(lzBucket.ReadGroups)
        End Function

        Public Function IsUserAllowedToViewItemType(ByVal rstrItemTypeID As String) As Boolean
            Dim lzType As ItemType = mzSession.Cache.CITypes(rstrItemTypeID)
            Return lzType IsNot Nothing AndAlso IsPermitted(lzType.ReadGroups)
        End Function

        Private Function IsPermitted(ByVal rzReadGroups As KeyList) As Boolean
            Dim lzUser As User = mzSession.User
            If lzUser Is Nothing Then Return False
            If lzUser.IsAdministrator OrElse rzReadGroups.Count = 0 Then Return True
            For Each lstrGroup As String In rzReadGroups
                Dim lzGroup As Group = mzSession.Cache.Groups(lstrGroup)
                If lzGroup IsNot Nothing AndAlso lzGroup.Members.ContainsKey(lzUser.ObjectID) Then Return True
            Next
            Return False
        End Function

    End Class

    ''' <summary>
    ''' Status and configuration of the servers for the diagnostics page. In the stand-in the indexing server is the
    ''' in-process full-text search and the reporting server the in-process one; there is no messaging or scheduler.
    ''' </summary>
    Public Class WeltavelSystemInfo

        Friend Sub New(ByVal rstrSeedPath As String, ByVal rzUpdateServer As ServerConfigInfo, ByVal rblnIndexing As Boolean)
            DBInfo_ConfigFilePath = rstrSeedPath
            IndexingServerConfig = rzUpdateServer
            ReportingServerConfig = rzUpdateServer
            IndexingManagerConfig = New ManagerConfigInfo
            ReportingManagerConfig = New ManagerConfigInfo
            MessagingConfig = New MessagingConfigInfo
            SchedulerConfig = New SchedulerConfigInfo
            IndexingServerStatus = If(rblnIndexing, "Running (in process)", "Not configured")
            IndexingManagerStatus = IndexingServerStatus
            ReportingServerStatus = If(ReportingServer.Current Is Nothing, "Not configured", "Running (in process)")
            ReportingManagerStatus = ReportingServerStatus
            MessagingStatus = "Not configured"
            SchedulerStatus = "Not configured"
            IndexingManagerError = If(rblnIndexing, "", "No indexing server is configured")
            ReportingManagerError = If(ReportingServer.Current Is Nothing, "No reporting database is configured", "")
        End Sub

        Public ReadOnly Property DBInfo_ConfigFilePath As String
        Public ReadOnly Property IndexingServerConfig As ServerConfigInfo
        Public ReadOnly Property ReportingServerConfig As ServerConfigInfo
        Public ReadOnly Property IndexingManagerConfig As ManagerConfigInfo
        Public ReadOnly Property ReportingManagerConfig As ManagerConfigInfo
        Public ReadOnly Property MessagingConfig As MessagingConfigInfo
        Public ReadOnly Property SchedulerConfig As SchedulerConfigInfo
        Public ReadOnly Property IndexingServerStatus As Object
        Public ReadOnly Property ReportingServerStatus As Object
        Public ReadOnly Property IndexingManagerStatus As Object
        Public ReadOnly Property ReportingManagerStatus As Object
        Public ReadOnly Property MessagingStatus As Object
        Public ReadOnly Property SchedulerStatus As Object
        Public ReadOnly Property IndexingManagerError As String
        Public ReadOnly Property IndexingManagerErrorDetails As String = ""
        Public ReadOnly Property ReportingManagerError As String
        Public ReadOnly Property ReportingManagerErrorDetails As String = ""
        Public ReadOnly Property IndexingManagerLogRecentHistory As String = ""
        Public ReadOnly Property IndexingManagerEmailLogRecentHistory As String = ""
        Public ReadOnly Property ReportingManagerLogRecentHistory As String = ""
        Public ReadOnly Property SchedulerLogRecentHistory As String = ""

    End Class

    ''' <summary>
    ''' The update server an indexing or reporting server reads from.
    ''' </summary>
    Public Class ServerConfigInfo

        Friend Sub New(ByVal rstrAddress As String, ByVal rintPort As Integer)
            UpdateServerAddress = rstrAddress
            UpdateServerPort = rintPort
            UpdateServerUri = $"http://{rstrAddress}:{rintPort}/"
        End Sub

        Public ReadOnly Property UpdateServerAddress As String
        Public ReadOnly Property UpdateServerPort As Integer
        Public ReadOnly Property UpdateServerUri As String
        Public ReadOnly Property UpdateServerPollPeriodSec As Integer = 0

    End Class

    ''' <summary>
    ''' Indexing or reporting manager settings (none are used by the in-process stand-in: all empty).
    ''' </summary>
    Public Class ManagerConfigInfo

        Public ReadOnly Property EmailAddressFrom As String = ""
        Public ReadOnly Property EmailAddressNotifyOnError As String = ""
        Public ReadOnly Property EmailAddressNotifyOnInformation As String = ""
        Public ReadOnly Property EmailAddressNotifyOnWarning As String = ""
        Public ReadOnly Property EmailLogFilePath As String = ""
        Public ReadOnly Property LogFilePath As String = ""
        Public ReadOnly Property SMTPServer As String = ""
        Public ReadOnly Property SleepPeriodMs As Integer = 0
        Public ReadOnly Property ItemBatchCount As Integer = 0
        Public ReadOnly Property LogActions As Boolean = False
        Public ReadOnly Property OptimizePeriodMins As Integer = 0
        Public ReadOnly Property StopWordList As String = ""
        Public ReadOnly Property SqlTimeoutSecs As Integer = 0

        Public Function TextExtensionToString() As String
            Return ""
        End Function

    End Class

    Public Class MessagingConfigInfo

        Public ReadOnly Property EmailAddress As String = ""
        Public ReadOnly Property LogFilePath As String = ""
        Public ReadOnly Property MaxFailures As Integer = 0
        Public ReadOnly Property RetryPeriodMs As Integer = 0
        Public ReadOnly Property SMTPServer As String = ""
        Public ReadOnly Property SleepPeriodMs As Integer = 0

    End Class

    Public Class SchedulerConfigInfo

        Public ReadOnly Property LogFilePath As String = ""
        Public ReadOnly Property SleepPeriodMs As Integer = 0
        Public ReadOnly Property Userid As String = ""

    End Class

End Namespace
