' Search control for group and user fields: typed text is matched against the cached groups and
' users, and the matches are kept in MatchingGroupsAndUsers before the text is reported as the new
' value. FieldType decides which lists are searched and how each match is written.
Imports ZalvaRen.Weltavel.Common
Imports ZalvaRen.Wasp

Partial Public Class QueryControl_GroupUser
  Inherits QueryControl_Base

  ''' <summary>
  ''' Stays Nothing until the text first changes; after that it is replaced on each change.
  ''' </summary>
  Private _MatchingGroupsAndUsers As Strings

  Public ReadOnly Property MatchingGroupsAndUsers() As Strings
    Get
      Return _MatchingGroupsAndUsers
    End Get
  End Property

  Public Sub New(ByVal rBrowserWindow As Wasp.WebBrowserWindow)
    MyBase.New(rBrowserWindow)

    'This call is required by the designer.
    Me.InitializeComponent()

    'Add any initialization after the InitializeComponent() call.

  End Sub

  Protected Overrides Sub InitialiseControl(ByVal rFindButton As Wasp.WebButton)
    ' Pressing Enter in the editor activates the find button passed in by the caller.
    TextEditor.EnterButton = rFindButton
  End Sub

  Public Overrides Property Values() As Strings
    Get
      Return New Strings(TextBox.Text)
    End Get
    Set(ByVal rNewValue As Strings)
      TextBox.Text = rNewValue(0)
    End Set
  End Property

#Region " Sub controls "

  <System.ComponentModel.Category("Sub Controls"), ComponentModel.Browsable(True)>
  Public ReadOnly Property TextBox() As Wasp.WebTextBox
    Get
      Return TextEditor
    End Get
  End Property

#End Region


  'if changed, fire events
  Private Sub UltraTextEditor1_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextEditor.TextChanged

    Try

      ' Find any matching groups and users,
      ' and notify any handlers.
      FindMatchingGroupsUsers()
      ' Matches are rebuilt before this call, so handlers reading MatchingGroupsAndUsers see
      ' results for the current text.
      NotifyValueChange(Me.TextBox.Text)
    Catch ex As Exception
      Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
    End Try

  End Sub


#Region " Group / user finding "

  Private Sub FindMatchingGroupsUsers()
    Dim strSearch As String

    strSearch = Me.TextEditor.Text.Trim
    ' Blank or whitespace-only text leaves an empty list rather than the previous matches.
    _MatchingGroupsAndUsers = New Strings

    If strSearch = "" Then Exit Sub

    ' Must something of a valid type. Group or user or group and user ... not none :)
    If FieldType <> FieldDef.FieldType.User Then _
      MatchingGroupsAndUsers.Add(FindMatchingGroups(strSearch))
    If FieldType <> FieldDef.FieldType.Group Then _
      MatchingGroupsAndUsers.Add(FindMatchingUsers(strSearch))

  End Sub


  Private Function FindMatchingGroups(ByVal rSearch As String) As Strings
    Dim rGroupsAndUsers As New Strings
    For Each rGroup As Group In gzSession.Cache.Groups
      ' Case is ignored, so "ad" matches a group named "Admins".
      If rGroup.Name.Contains(rSearch, StringComparison.OrdinalIgnoreCase) Then
        If FieldType = FieldDef.FieldType.Group Then
          rGroupsAndUsers.Add(rGroup.ObjectID)
        Else
          ' For a combined field a group is written as "ID/%", leaving the user part open; a Group
          ' field stores the bare ID.
          rGroupsAndUsers.Add($"{rGroup.ObjectID}/%")
        End If
      End If
    Next


    Return rGroupsAndUsers
  End Function

  Private Function FindMatchingUsers(ByVal rSearch As String) As Strings
    Dim rGroupsAndUsers As New Strings
    For Each rUser As User In gzSession.Cache.Users
      If rUser.FullName.Contains(rSearch, StringComparison.OrdinalIgnoreCase) Then
        If FieldType = FieldDef.FieldType.User Then
          rGroupsAndUsers.Add(rUser.ObjectID)
        Else
          ' The mirror form "%/ID" leaves the group part open for a matched user.
          rGroupsAndUsers.Add($"%/{rUser.ObjectID}")
        End If

      End If
    Next

    Return rGroupsAndUsers
  End Function
#End Region

End Class
