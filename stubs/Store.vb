' Part of the stand-in for the Weltavel servers and their client library: the in-memory store and its seed.
Imports System.Collections.Generic
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Xml.Linq

Namespace ZalvaRen.Weltavel.Common

    ''' <summary>
    ''' The in-process replacement of the Weltavel servers: one per process, shared by all sessions, loaded from seed.xml
    ''' beside the assembly on the first Connect. Metadata (see SessionCache.Load) and passwords come from this part;
    ''' items (StoreItems.vb) and publishable items and the transaction log (StoreQueries.vb) from the others.
    ''' Callers lock SyncRoot while they read or change the store.
    ''' </summary>
    Partial Friend Class Store

        Friend Const SEED_FILE As String = "seed.xml"

        Private Shared mzCurrent As Store
        Private Shared ReadOnly mzOpenLock As New Object

        Friend ReadOnly SyncRoot As New Object
        Private ReadOnly mzSeed As XElement
        Private ReadOnly mstrSeedPath As String
        Private ReadOnly mzCache As SessionCache
        Private ReadOnly mzPasswords As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mstrItemLibrary As String
        Private mlngLastID As Long

        ''' <summary>
        ''' The store of the process, Nothing until a session has connected.
        ''' </summary>
        Friend Shared ReadOnly Property Current As Store
            Get
                Return mzCurrent
            End Get
        End Property

        ''' <summary>
        ''' The store, loaded from the seed on the first call.
        ''' </summary>
        Friend Shared Function Open() As Store
            SyncLock mzOpenLock
                If mzCurrent Is Nothing Then mzCurrent = New Store(FindSeed())
                Return mzCurrent
            End SyncLock
        End Function

        ''' <summary>
        ''' seed.xml beside this assembly (its original location, as ASP.NET may run a shadow copy), else in the
        ''' application's folder or its bin folder.
        ''' </summary>
        Private Shared Function FindSeed() As String
            Dim lzFolders As New List(Of String)
            Dim lzAssembly = GetType(Store).Assembly
            Try
                lzFolders.Add(Path.GetDirectoryName(New Uri(lzAssembly.CodeBase).LocalPath))
            Catch ex As Exception
            End Try
            lzFolders.Add(Path.GetDirectoryName(lzAssembly.Location))
            lzFolders.Add(AppDomain.CurrentDomain.BaseDirectory)
            lzFolders.Add(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "bin"))
            For Each lstrFolder As String In lzFolders
                If lstrFolder <> "" AndAlso File.Exists(Path.Combine(lstrFolder, SEED_FILE)) Then Return Path.Combine(lstrFolder, SEED_FILE)
            Next
            Throw New FileNotFoundException("The store's seed file was not found beside the assembly: " & String.Join(", ", lzFolders), SEED_FILE)
        End Function

        Private Sub New(ByVal rstrSeedPath As String)
            mstrSeedPath = rstrSeedPath
            mzSeed = XElement.Load(rstrSeedPath)
            For Each lzUser As XElement In mzSeed.Element("Users").Elements("User")
                mzPasswords(lzUser.@ID) = If(lzUser.@Password, "")
            Next
            ' New IDs continue above the highest number of any ID in the seed ("CI:12", "OLK:3" ...).
            For Each lzAttribute As XAttribute In mzSeed.DescendantsAndSelf.Attributes
                Dim lzMatch As Match = Regex.Match(lzAttribute.Value, "^[A-Za-z$]+:(\d{1,15})$")
                If lzMatch.Success Then mlngLastID = Math.Max(mlngLastID, CLng(lzMatch.Groups(1).Value))
            Next
            mstrItemLibrary = GetItemLibraryDirectory()
            Directory.CreateDirectory(mstrItemLibrary)
            mzCache = New SessionCache(Me)
            mzCache.Load(mzSeed)
            LoadItems()
            LoadPublishableItems()
        End Sub

        ''' <summary>
        ''' ItemLibrary under the web application's data folder, else under the temp folder.
        ''' </summary>
        Private Shared Function GetItemLibraryDirectory() As String
            Dim lzWebApp = ZalvaRen.Wasp.Globals.WebApp
            If lzWebApp IsNot Nothing AndAlso lzWebApp.DataDirectory <> "" Then Return Path.Combine(lzWebApp.DataDirectory, "ItemLibrary")
            Return Path.Combine(Path.GetTempPath, "Weltavel", "ItemLibrary")
        End Function

        ''' <summary>
        ''' The seed's root element (each part loads its own elements).
        ''' </summary>
        Friend ReadOnly Property Seed As XElement
            Get
                Return mzSeed
            End Get
        End Property

        Friend ReadOnly Property SeedPath As String
            Get
                Return mstrSeedPath
            End Get
        End Property

        ''' <summary>
        ''' A new object ID "prefix:n"; n is unique in the store across all prefixes.
        ''' </summary>
        Friend Function NewObjectId(ByVal rstrPrefix As String) As String
            Return rstrPrefix & ":" & Interlocked.Increment(mlngLastID).ToString
        End Function

        Friend ReadOnly Property Cache As SessionCache
            Get
                Return mzCache
            End Get
        End Property

        ''' <summary>
        ''' User ObjectID to password.
        ''' </summary>
        Friend ReadOnly Property Passwords As Dictionary(Of String, String)
            Get
                Return mzPasswords
            End Get
        End Property

        ''' <summary>
        ''' The folder of attached files (the item library); a file "FIL:name" is the file name there.
        ''' </summary>
        Friend ReadOnly Property ItemLibraryDirectory As String
            Get
                Return mstrItemLibrary
            End Get
        End Property

    End Class

End Namespace
