Option Strict On
Option Explicit On
Option Infer Off

Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

''' <summary>
''' Resolution is a chain of modal dialogs: each close handler stores a value and calls back into
''' ResolveNextSymbolic. Progress therefore lives in the fields, and the caller learns the outcome
''' only through the callback given to Resolve. That callback gets OK at the end, or a non-OK result
''' on the first failure or cancel.
''' </summary>
Public Class QuerySymbolicResolver

    Delegate Sub SymbolicResolutionComplete(ByVal rResult As DialogResult,
                                            ByVal rOriginalQuery As String,
                                            ByVal rResolvedQuery As String,
                                            ByVal rSymbolicBag As QuerySymbolicBag)

    Private mModalCallback As SymbolicResolutionComplete
    Private mBrowserWindow As WebBrowserWindow
    Private mSymbolics As QuerySymbolicCollection
    Private mSymbolicBag As QuerySymbolicBag
    ''' <summary>
    ''' When True, a symbolic already in the bag is reused without a dialog. When False, every
    ''' user-defined symbolic is prompted for, and the capture form is offered the bag value as its
    ''' starting value.
    ''' </summary>
    Private mDontAskForSymbolicIfAlreadyHaveValue As Boolean
    Private mQueryString As String
    ''' <summary>
    ''' The query split on "$$": odd indexes hold symbolic names, and even indexes hold the text
    ''' around them.
    ''' </summary>
    Private mQueryBits() As String
    Private mBitBeingProcessed As Integer
    ''' <summary>
    ''' The upper-cased name used for the collection and bag lookups. It must stay set until the
    ''' current dialog closes, because SetValueAndContinueProcessing stores the value under it.
    ''' </summary>
    Private mSymbolicKey As String
    Private mSymbolicName As String
    Private mOneOrMoreSymbolicsResolved As Boolean

    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow,
                   ByVal rQueryString As String,
                   ByVal rSymbolics As QuerySymbolicCollection,
                   ByVal rSymbolicBag As QuerySymbolicBag,
                   ByVal rDontAskForSymbolicIfAlreadyHaveValue As Boolean)
        mBrowserWindow = rBrowserWindow
        mQueryString = rQueryString
        mSymbolics = rSymbolics
        mSymbolicBag = rSymbolicBag
        ' A Nothing bag is replaced with an empty one, so lookups work and the callback always
        ' receives a bag.
        If mSymbolicBag Is Nothing Then mSymbolicBag = New QuerySymbolicBag
        mDontAskForSymbolicIfAlreadyHaveValue = rDontAskForSymbolicIfAlreadyHaveValue
    End Sub

    Public Sub Resolve(ByVal rModalCallback As SymbolicResolutionComplete)
        mModalCallback = rModalCallback
        ' Example: "a = $$X$$ and b = $$MYNAME$$" splits into "a = ", "X", " and b = ", "MYNAME"
        ' and "". Indexes 1 and 3 are resolved, and the loop ends when the index reaches 5.
        mQueryBits = mQueryString.Split(New String() {"$$"}, StringSplitOptions.None)
        mBitBeingProcessed = 1
        ResolveNextSymbolic()
    End Sub

    Private Sub ResolveNextSymbolic()
        ' Stops once the index reaches the last piece; in the example 5 >= 4 ends it. In "a $$X"
        ' the split gives two pieces, so 1 >= 1 ends it at once and X is never resolved.
        If mBitBeingProcessed >= mQueryBits.Length - 1 Then
            Dim zResolvedQuery As String
            ' Joining with an empty separator drops the "$$" markers. When nothing was resolved,
            ' the original text is returned unchanged, markers included.
            If mOneOrMoreSymbolicsResolved Then
                zResolvedQuery = String.Join("", mQueryBits)
            Else
                zResolvedQuery = mQueryString
            End If
            mModalCallback.Invoke(DialogResult.OK, mQueryString, zResolvedQuery, mSymbolicBag)
            Exit Sub
        End If

        mSymbolicName = mQueryBits(mBitBeingProcessed)
        ' Built-in names match case-insensitively and are checked before the collection, so a user
        ' symbolic named MYNAME, MYUSERID or HOMEGROUP is never consulted.
        mSymbolicKey = mSymbolicName.ToUpper
        Select Case mSymbolicKey
            Case "MYNAME"
                SetValueAndContinueProcessing(Globals.gzSession.User.FullName)
            Case "MYUSERID"
                SetValueAndContinueProcessing(Globals.gzSession.User.Userid)
            Case "HOMEGROUP"
                If Globals.gzSession.Cache.Groups.Exists(Globals.HomeGroupId) = False Then
                    mBrowserWindow.MsgBox("Resolve Symbolics", "User does not have a Homegroup defined")
                    mModalCallback.Invoke(DialogResult.Cancel, mQueryString, "", mSymbolicBag)
                    Exit Sub
                Else
                    SetValueAndContinueProcessing(Globals.gzSession.Cache.Groups.Item(Globals.HomeGroupId).Name)
                End If
            Case Else
                ' An undefined name cancels the whole resolution; values resolved so far stay in
                ' the bag passed back.
                If mSymbolics.Exists(mSymbolicKey) = False Then
                    mBrowserWindow.MsgBox("Resolve Symbolics", "Symbolic '" & mSymbolicName & "' not defined")
                    mModalCallback.Invoke(DialogResult.Cancel, mQueryString, "", mSymbolicBag)
                    Exit Sub
                End If

                Dim zSymbolic As QuerySymbolic = mSymbolics.Item(mSymbolicKey)
                Dim zSymbolicValue As String = ""
                If mSymbolicBag.ContainsKey(mSymbolicKey) Then
                    zSymbolicValue = mSymbolicBag.Item(mSymbolicKey)
                End If

                ' Prompts when the bag has no value or when reuse is switched off; otherwise the
                ' bag value is substituted without a dialog.
                If mSymbolicBag.ContainsKey(mSymbolicKey) = False OrElse mDontAskForSymbolicIfAlreadyHaveValue = False Then

                    Select Case zSymbolic.Type
                        Case QuerySymbolic.SymbolicType.ItemID, QuerySymbolic.SymbolicType.UserLinkedList
                            Dim zPrompt As String = "Enter symbolic '" & zSymbolic.Name & "'"
                            Dim zPrompt2 As String = ""
                            If zSymbolic.UserPrompt <> "" Then
                                zPrompt2 = zSymbolic.UserPrompt
                            Else
                                ' No user prompt has been defined for this symbolic
                                If zSymbolic.Type = QuerySymbolic.SymbolicType.ItemID Then
                                    zPrompt2 = "Select an item for '" & zSymbolic.Name & "'"
                                Else
                                    zPrompt2 = "Select one or more items for '" & zSymbolic.Name & "'"
                                End If
                            End If

                            ' The symbolic's item-select CQL is parsed and run to get the
                            ' candidate items and the item type for the selection form.
                            Dim zSelectQueryToBuild As CQLParser.CiQueryAndItemType = CQLParser.Parse(zSymbolic.GetItemSelectCql, Globals.gzSession.Cache)
                            Dim zSelectItems As LiveObjects = Nothing
                            Dim zErrorInfo As New ErrorInfo
                            Dim zRecordCount As Integer

                            zRecordCount = Globals.gzSession.Query(zSelectQueryToBuild.Query, zSelectItems, zErrorInfo)
                            ' A positive return shows the ErrorInfo. Above 4, resolution is
                            ' cancelled; from 1 to 4 the selection form still opens.
                            If zRecordCount > 0 Then
                                Form_ErrorDisplay.DisplayModal(Me.mBrowserWindow, zErrorInfo)
                                If zRecordCount > 4 Then
                                    mModalCallback.Invoke(DialogResult.Cancel, mQueryString, "", mSymbolicBag)
                                    Exit Sub
                                End If
                            End If

                            Dim zSelectType As Form_CISelect.eSelectType
                            ' ItemID allows a single item and UserLinkedList several;
                            ' IsSelectVersion switches the form to version display.
                            If zSymbolic.Type = QuerySymbolic.SymbolicType.ItemID Then
                                zSelectType = Form_CISelect.eSelectType.Single
                            Else
                                zSelectType = Form_CISelect.eSelectType.Multi
                            End If
                            Dim zDisplayMode As Form_CISelect.DisplayMode
                            If zSymbolic.IsSelectVersion = True Then
                                zDisplayMode = Form_CISelect.DisplayMode.Version
                            Else
                                zDisplayMode = Form_CISelect.DisplayMode.CI
                            End If

                            Form_CISelect.DisplayModal(mBrowserWindow, zDisplayMode, zSelectType, Form_CISelect.eListType.ListAllItems_TargetCIsSupplied, Nothing, Nothing, zSelectQueryToBuild.ItemType.ObjectID, zSelectItems, "", zPrompt, zPrompt2, "", False,
                                                       AddressOf Form_CiSelect_Closed)
                        Case Else
                            ' Any other type is captured by a form seeded with the current bag
                            ' value, or an empty string when the bag has none.
                            Form_CaptureQuerySymbolic.DisplayModal(mBrowserWindow, zSymbolic, zSymbolicValue, AddressOf Form_CaptureQuerySymbolic_Closed)
                    End Select
                Else
                    SetValueAndContinueProcessing(zSymbolicValue)
                End If
        End Select
    End Sub

    Private Sub Form_CiSelect_Closed(rResult As DialogResult, rSelectedItems As LiveObjects)
        ' A cancelled selection ends resolution and passes the dialog's own result through to the
        ' caller.
        If rResult <> DialogResult.OK Then
            mModalCallback.Invoke(rResult, mQueryString, "", mSymbolicBag)
            Exit Sub
        End If
        ' The selected items' keys, formatted by KeyList.ToString with a quote and a comma, become
        ' the value of this symbolic.
        SetValueAndContinueProcessing(rSelectedItems.KeyList.ToString("'", ","))
    End Sub

    Private Sub Form_CaptureQuerySymbolic_Closed(rResult As DialogResult, rSymbolicValue As String)
        If rResult <> DialogResult.OK Then
            mModalCallback.Invoke(rResult, mQueryString, "", mSymbolicBag)
            Exit Sub
        End If
        SetValueAndContinueProcessing(rSymbolicValue)
    End Sub

    Private Sub SetValueAndContinueProcessing(rValue As String)
        ' Overwrites the name piece, so the final join splices the value into the surrounding
        ' text.
        mQueryBits(mBitBeingProcessed) = rValue
        ' Removing first lets Add replace a value left by an earlier run or an earlier occurrence
        ' of the same name.
        If mSymbolicBag.ContainsKey(mSymbolicKey) Then mSymbolicBag.Remove(mSymbolicKey)
        mSymbolicBag.Add(mSymbolicKey, rValue)
        mOneOrMoreSymbolicsResolved = True
        ' Moves past the following text piece to the next name index. Built-ins continue
        ' synchronously here, while prompted symbolics continue from their close handlers.
        mBitBeingProcessed += 2
        ResolveNextSymbolic()
    End Sub

End Class
