Imports ZalvaRen.Weltavel.Common

Partial Public Class TabPanel_AuditHistory
    Inherits DesktopTabPanel

    Private mObjectId As String

    Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
        MyBase.New(rBrowserWindow, Wasp.LayoutType.vbox, "/")
        Me.InitializeComponent()
	End Sub

    ''' <summary>
    ''' Only results above 4 count as failure and yield Nothing. Results 1 to 4 have already shown
    ''' their errors, and the panel is still returned.
    ''' </summary>
    Public Shared Function GetInitialisedControl(ByVal rBrowserWindow As Wasp.WebBrowserWindow, ByVal rObjectId As String) As TabPanel_AuditHistory
        Dim lClass As New TabPanel_AuditHistory(rBrowserWindow)
        If lClass.Initialise(rObjectId) > 4 Then
            Return Nothing
        Else
            Return lClass
        End If
    End Function

#Region "Initialisations"
    ''' <summary>
    ''' The part of the id before the first colon (for example "CI" from "CI:123") chooses the
    ''' permission check, how wide the query is and how the title is built. Returns 0 on success,
    ''' otherwise the failing result, or 8 when no history exists.
    ''' </summary>
    Private Function Initialise(ByVal rObjectId As String) As Integer

        mObjectId = rObjectId

        SetUrl(String.Format("/item/history/{0}", mObjectId.ToLower))

		Dim lPredictedErrors As New ErrorInfo
		Dim lResult As Integer

        'If user is not administrator check for read permissions on rObjectId before allowing access to audit history
        If Not gzSession.User.IsAdministrator Then
            ' Fetching the CI serves as the read check for non-administrators. Results above 4
            ' abort, while lower non-zero results show their errors and continue. No fetch is made
            ' for "OLK" or any other prefix.
            Select Case rObjectId.Split(CChar(":"))(0)
                Case "CIV", "CI", "CIS"
                    Dim lzCI As CIObject = Nothing
                    lResult = gzSession.GetCI(rObjectId, lzCI, lPredictedErrors, ge_CIDetail.AttributesAndLinks, False, True, Nothing)
                    If lResult > 0 Then
                        Form_ErrorDisplay.DisplayModal(MyBase.BrowserWindow, lPredictedErrors)
                        If lResult > 4 Then Return lResult
                    End If
                Case "OLK"
            End Select

        End If


        ' The primary-id condition is always present. For the prefixes below, it is OR'ed with
        ' both secondary-id fields, so activities that reference the object only as a secondary
        ' object are also returned.
        Dim lzQueryCondition As New QueryCondition("FLD:A$ACTPRIMARYOBJID", QueryCondition.QueryOperator.eqEqualTo, rObjectId)
        Dim lzQuery As New QueryOR(lzQueryCondition)

        Select Case rObjectId.Split(CType(":", Char))(0)
            Case "CI", "CIS", "CIV", "GRP", "ROL", "USR"
                Dim lzSecondaryQueryCondition1 As New QueryCondition("FLD:A$ACTSECONDARYOBJID1", QueryCondition.QueryOperator.eqEqualTo, rObjectId)
                lzQuery.QueryBlocks.Add(lzSecondaryQueryCondition1)

                Dim lzSecondaryQueryCondition2 As New QueryCondition("FLD:A$ACTSECONDARYOBJID2", QueryCondition.QueryOperator.eqEqualTo, rObjectId)
                lzQuery.QueryBlocks.Add(lzSecondaryQueryCondition2)
        End Select

		Dim lzTransactionLogQuery As New TransactionLogQuery(True, lzQuery)

		Dim lzActivityCollection As ActivityCollection = Nothing

		' A fresh ErrorInfo stops errors already shown from the GetCI check from being displayed
		' again.
		lPredictedErrors = New ErrorInfo

		lResult = gzSession.QueryTransactionLog(lzTransactionLogQuery, lzActivityCollection, lPredictedErrors)
		If lResult > 0 Then Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, lPredictedErrors)
		If lResult > 4 Then Return lResult

		' An empty history shows CWG017 and returns 8, which makes GetInitialisedControl return
		' Nothing.
		If lzActivityCollection.Count = 0 Then
			Form_ErrorDisplay.DisplayModal(Me.BrowserWindow, WeltavelWebGuiError.CWG017(rObjectId))
			Return 8
		Else
            Select Case rObjectId.Split(CType(":", Char))(0)
                Case "CI", "CIV", "CIS"
                    Me.TitleHtml = "History of " & GetColouredObjectSpec(lzActivityCollection.Item(1).PrimaryObjectSpec, DisplayMode.Display)
                Case "OLK"
                    Dim lzAction As Common.Action = lzActivityCollection.Item(1).Actions(0)
                    Dim lColouredLinkspec1 As String = GetColouredObjectSpec(lzAction.SecondaryObjectSpec1, DisplayMode.Display)
                    Dim lColouredLinkspec2 As String = GetColouredObjectSpec(lzAction.SecondaryObjectSpec2, DisplayMode.Display)
                    ' The middle part of the link title is the text before the first "/" of the
                    ' primary spec, trimmed; for example, "A / B" gives "A".
                    Dim lRightLinkSpec As String = lzAction.PrimaryObjectSpec.Split(CType("/", Char))(0).Trim
                    TitleHtml = "History of Link: " & lColouredLinkspec1 & " - " & lRightLinkSpec & " - " & lColouredLinkspec2

                Case Else
                    ' For other prefixes, the title comes from the first activity whose primary id
                    ' matches ignoring case. If none match, TitleHtml keeps whatever value it
                    ' already had.
                    For Each lzActivity As Activity In lzActivityCollection
                        If lzActivity.PrimaryObjectID.ToUpper = rObjectId.ToUpper Then
                            TitleHtml = "History of " & GetColouredObjectSpec(lzActivity.PrimaryObjectSpec, DisplayMode.Display)
                            Exit For
                        End If
                    Next
            End Select


        End If

		Me.TabTooltip = Me.TitleHtml

		HeaderLabel.Html = Me.TitleHtml

		HistoryHtml.Initialise(rObjectId, lzActivityCollection)

		' The object is added to recent items only after the history has loaded successfully.
		gzSession.RecentItemsList.Add(rObjectId)

		Return 0

	End Function
	
#End Region

End Class
