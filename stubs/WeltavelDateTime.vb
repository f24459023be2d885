' Part of the stand-in for the Weltavel servers and their client library: date, time and date-time values as stored in fields.
Imports System.Globalization

Namespace ZalvaRen.Weltavel.Common

    ''' <summary>
    ''' A date and time as Weltavel stores it: "yyyy-MM-dd HH:mm:ss" in UTC, "" when empty.
    ''' </summary>
    Public Class WeltavelDateTime

        ''' <summary>
        ''' Universal: a Date of Kind Local is converted, any other is taken as UTC (results are UTC).
        ''' Local: the user's time zone (Utilities.Globals.GetUsersTimeZone).
        ''' ForceUTC: the clock value is UTC whatever its Kind.
        ''' </summary>
        Public Enum TimeZoneMode
            Universal = 0
            Local = 1
            ForceUTC = 2
        End Enum

        Friend Const STORAGE_FORMAT As String = "yyyy-MM-dd HH:mm:ss"

        Private mblnIsNull As Boolean = True
        Private mdtUtc As Date

        Public Sub New(ByVal rstrRawValue As String)
            Dim ldtValue As Date
            If TryParseStored(rstrRawValue, ldtValue) Then
                mdtUtc = ldtValue
                mblnIsNull = False
            End If
        End Sub

        Public Sub New(ByVal rdtValue As Date)
            Me.New(rdtValue, TimeZoneMode.Universal)
        End Sub

        Public Sub New(ByVal rdtValue As Date, ByVal reMode As TimeZoneMode)
            Select Case reMode
                Case TimeZoneMode.Local
                    mdtUtc = TimeZoneInfo.ConvertTimeToUtc(Date.SpecifyKind(rdtValue, DateTimeKind.Unspecified), ZalvaRen.Utilities.Globals.GetUsersTimeZone())
                Case TimeZoneMode.ForceUTC
                    mdtUtc = Date.SpecifyKind(rdtValue, DateTimeKind.Utc)
                Case Else
                    If rdtValue.Kind = DateTimeKind.Local Then rdtValue = rdtValue.ToUniversalTime
                    mdtUtc = Date.SpecifyKind(rdtValue, DateTimeKind.Utc)
            End Select
            ' Stored to the second.
            mdtUtc = mdtUtc.AddTicks(-(mdtUtc.Ticks Mod TimeSpan.TicksPerSecond))
            mblnIsNull = False
        End Sub

        ''' <summary>
        ''' The current time.
        ''' </summary>
        Friend Shared Function Now() As WeltavelDateTime
            Return New WeltavelDateTime(Date.UtcNow, TimeZoneMode.ForceUTC)
        End Function

        Public ReadOnly Property IsNull As Boolean
            Get
                Return mblnIsNull
            End Get
        End Property

        Public ReadOnly Property IsNotNull As Boolean
            Get
                Return Not mblnIsNull
            End Get
        End Property

        ''' <summary>
        ''' The value as a Date: UTC (Kind Utc) for Universal and ForceUTC, the user's time for Local.
        ''' Date.MinValue when empty.
        ''' </summary>
        Public Function ToDateAndTime(Optional ByVal reMode As TimeZoneMode = TimeZoneMode.Universal) As Date
            If mblnIsNull Then Return Date.MinValue
            If reMode = TimeZoneMode.Local Then
                Return Date.SpecifyKind(TimeZoneInfo.ConvertTimeFromUtc(mdtUtc, ZalvaRen.Utilities.Globals.GetUsersTimeZone()), DateTimeKind.Unspecified)
            End If
            Return mdtUtc
        End Function

        ''' <summary>
        ''' The storage text ("" when empty).
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ToString(TimeZoneMode.Universal)
        End Function

        ''' <summary>
        ''' The text in the storage format, in UTC or (Local) in the user's time zone.
        ''' </summary>
        Public Overloads Function ToString(ByVal reMode As TimeZoneMode) As String
            If mblnIsNull Then Return ""
            Return ToDateAndTime(reMode).ToString(STORAGE_FORMAT, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Reads a stored value (also accepts the ISO form with "T" and a zone), as UTC.
        ''' </summary>
        Friend Shared Function TryParseStored(ByVal rstrRawValue As String, ByRef rdtUtc As Date) As Boolean
            If String.IsNullOrWhiteSpace(rstrRawValue) Then Return False
            Return Date.TryParseExact(rstrRawValue.Trim, New String() {STORAGE_FORMAT, "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ssK", "yyyy-MM-ddTHH:mm:ss.FFFFFFFK"},
                                       CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal, rdtUtc)
        End Function

    End Class

    ''' <summary>
    ''' A date as Weltavel stores it: "yyyy-MM-dd", "" when empty. A value type: Nothing is the empty date.
    ''' </summary>
    Public Structure WeltavelDate

        Private mblnHasValue As Boolean
        Private mdtDate As Date

        Public Sub New(ByVal rstrRawValue As String)
            Dim ldtValue As Date
            If Not String.IsNullOrWhiteSpace(rstrRawValue) AndAlso
               Date.TryParseExact(rstrRawValue.Trim, New String() {"yyyy-MM-dd", WeltavelDateTime.STORAGE_FORMAT}, CultureInfo.InvariantCulture, DateTimeStyles.None, ldtValue) Then
                mdtDate = ldtValue.Date
                mblnHasValue = True
            End If
        End Sub

        Public Sub New(ByVal rdtValue As Date)
            mdtDate = rdtValue.Date
            mblnHasValue = True
        End Sub

        Public ReadOnly Property IsNull As Boolean
            Get
                Return Not mblnHasValue
            End Get
        End Property

        ''' <summary>
        ''' The date (Date.MinValue when empty).
        ''' </summary>
        Public Function ToDate() As Date
            If Not mblnHasValue Then Return Date.MinValue
            Return mdtDate
        End Function

        Public Overrides Function ToString() As String
            If Not mblnHasValue Then Return ""
            Return mdtDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        End Function

    End Structure

    ''' <summary>
    ''' A time of day as Weltavel stores it: "HH:mm:ss", "" when empty.
    ''' </summary>
    Public Class WeltavelTime

        Private mblnIsNull As Boolean = True
        Private mzTime As TimeSpan

        ''' <summary>
        ''' An empty time.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal rstrRawValue As String)
            Dim ldtValue As Date
            If Not String.IsNullOrWhiteSpace(rstrRawValue) AndAlso
               Date.TryParseExact(rstrRawValue.Trim, New String() {"HH:mm:ss", "HH:mm", "H:mm", "H:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, ldtValue) Then
                mzTime = ldtValue.TimeOfDay
                mblnIsNull = False
            End If
        End Sub

        Public Sub New(ByVal rdtValue As Date)
            mzTime = New TimeSpan(rdtValue.Hour, rdtValue.Minute, rdtValue.Second)
            mblnIsNull = False
        End Sub

        Public ReadOnly Property Hours As Integer
            Get
                Return mzTime.Hours
            End Get
        End Property

        Public ReadOnly Property Minutes As Integer
            Get
                Return mzTime.Minutes
            End Get
        End Property

        Public ReadOnly Property Seconds As Integer
            Get
                Return mzTime.Seconds
            End Get
        End Property

        Public ReadOnly Property IsNull As Boolean
            Get
                Return mblnIsNull
            End Get
        End Property

        Public Overrides Function ToString() As String
            If mblnIsNull Then Return ""
            Return String.Format(CultureInfo.InvariantCulture, "{0:00}:{1:00}:{2:00}", mzTime.Hours, mzTime.Minutes, mzTime.Seconds)
        End Function

    End Class

End Namespace
