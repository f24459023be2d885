Imports ZalvaRen.Weltavel.Common

Partial Public Class TabPanel_UserActivities
    Inherits DesktopTabPanel

    Private mStandardQuery As ActivitiesQuery

    Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
        MyBase.New(rBrowserWindow, Wasp.LayoutType.vbox, "/")
        Me.InitializeComponent()
	End Sub

    ''' <summary>
    ''' Returns Nothing only when Initialise gives a result above 4. Lower non-zero results still
    ''' return the panel after their errors are shown.
    ''' </summary>
    Public Shared Function GetInitialisedControl(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rQuery As ActivitiesQuery) As TabPanel_UserActivities
        Dim lClass As New TabPanel_UserActivities(rBrowserWindow)
        If lClass.Initialise(rQuery) > 4 Then
            Return Nothing
        Else
            Return lClass
        End If
    End Function

    ''' <summary>
    ''' The URL uses the lowercased enum name. The session query filters on session ID alone, with
    ''' no user or type filter. Every other choice goes to the date overload with "ME" as the user
    ''' list.
    ''' </summary>
    Private Function Initialise(ByVal rStandardQuery As ActivitiesQuery) As Integer

        mStandardQuery = rStandardQuery

        SetUrl(String.Format("/audit/activities/{0}", mStandardQuery.ToString.ToLower))

        Dim lzTransactionLogQuery As TransactionLogQuery
		Dim lzQueryCondition As QueryCondition

		Dim lzSession As UI.Session = Globals.gzSession

		Select Case rStandardQuery
			Case ActivitiesQuery.thissession
				Me.Title = "My activities in this session"

				lzQueryCondition = New QueryCondition("FLD:A$ACVSESSION", QueryCondition.QueryOperator.eqEqualTo, lzSession.SessionID)
				lzTransactionLogQuery = New TransactionLogQuery(False, lzQueryCondition)

				Return Me.Initialise(lzTransactionLogQuery)

			Case ActivitiesQuery.today
				Return Me.Initialise(Date.Today, "My activities today", New Strings("ME"))

			Case ActivitiesQuery.lastweek
				' The start is midnight today minus 7 days, so on day 10 the query covers day 3 at
				' 00:00 up to now.
				Return Me.Initialise(Date.Today.Subtract(New TimeSpan(7, 0, 0, 0)), "My activities in the last week", New Strings("ME"))

			Case ActivitiesQuery.last60days
				Return Me.Initialise(Date.Today.Subtract(New TimeSpan(60, 0, 0, 0)), "My activities in the last 60 days", New Strings("ME"))

			' Any value not matched above falls back to a 365-day window.
			Case Else
                Return Me.Initialise(Date.Today.Subtract(New TimeSpan(365, 0, 0, 0)), "My activities in the last year", New Strings("ME"))

        End Select

	End Function

	Private Function Initialise(ByVal rSince As Date, ByVal rTitle As String, ByVal rUserIds As Strings) As Integer

		Me.Title = rTitle
		Me.TabTooltip = Me.Title
		HeaderLabel.Html = Me.Title

		Dim lzSession As UI.Session = Globals.gzSession

		Dim lzUserIdQuery As QueryCondition
		Dim lzUserIds As Strings
		' With no user ids, a not-equal test against a fixed literal stands in for a user filter,
		' matching every user value except that literal.
		If rUserIds Is Nothing OrElse rUserIds.Count = 0 Then
			lzUserIdQuery = New QueryCondition("FLD:A$ACVUSER", QueryCondition.QueryOperator.eqNotEqualTo, "blah blah blah")
		Else
			' "ME" in the joined id list is replaced with the current user's ObjectID before the
			' list is rebuilt for the is-in test.
			lzUserIds = New Strings(rUserIds.ToString.Replace("ME", lzSession.User.ObjectID))
			lzUserIdQuery = New QueryCondition("FLD:A$ACVUSER", QueryCondition.QueryOperator.eqIsIn, lzUserIds)
		End If

		' The start date is converted to a universal-time WeltavelDateTime string and compared
		' inclusively.
		Dim lzDateQuery As New QueryCondition("FLD:A$ACVDATETIME", QueryCondition.QueryOperator.eqGreaterThanOrEqualTo, New WeltavelDateTime(rSince, WeltavelDateTime.TimeZoneMode.Universal).ToString)

		' System events are excluded from the results.
		Dim lzTypeQuery As New QueryCondition("FLD:I$ACVTYPE", QueryCondition.QueryOperator.eqNotEqualTo)
		lzTypeQuery.AddValue(Activity.ActivityTypeToInteger(Activity.ActivityType.SystemEvent))

		Dim lzQueryAnd As New QueryAND(lzUserIdQuery, lzDateQuery, lzTypeQuery)
        Dim lzTransactionLogQuery As New TransactionLogQuery(False, lzQueryAnd)

		Return Initialise(lzTransactionLogQuery)

	End Function

	''' <summary>
	''' A result above 4 aborts before the list is loaded. Warnings still load the list, and an
	''' empty collection is loaded without any check.
	''' </summary>
	Public Function Initialise(ByVal rzQuery As TransactionLogQuery) As Integer

		Dim lzActivityCollection As ActivityCollection = Nothing
		Dim lzErrorInfo As New ErrorInfo

		Dim lResult As Integer = gzSession.QueryTransactionLog(rzQuery, lzActivityCollection, lzErrorInfo)
		If lResult > 0 Then Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, lzErrorInfo)
		If lResult > 4 Then Return lResult

        ActivitiesList.Load(lzActivityCollection)


        Return 0

	End Function
	
	Private Sub ActivitiesList_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ActivitiesList.SelectionChanged

		Try

			If Me.ActivitiesList.Grid.SelectedKeys.Count = 0 Then Exit Sub

            ' Each row's Tag holds its Activity object.
            Dim lzActivity As Activity = ActivitiesList.Grid.SelectedRows(0).Tag

            ' "CI", "CIS" and "CIV" ids all start with "CI", so all three trigger a desktop
            ' preview. The history pane is refreshed for any selected activity.
            If lzActivity.PrimaryObjectID.StartsWith("CI") Then
                Globals.GetDesktop(Me.BrowserWindow).PreviewItem(lzActivity.PrimaryObjectID)
            End If

            Me.HistoryHtml.Initialise(lzActivity.ID)

		Catch ex As Exception
			Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelError.CIM001(ex))
		End Try

	End Sub

End Class
