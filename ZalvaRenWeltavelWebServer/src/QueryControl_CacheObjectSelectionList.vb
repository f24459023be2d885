' Query control offering a scrollable checkbox list of buckets or statuses drawn from the session
' cache. InitialiseControl fills the list from the type ID and field type recorded by Initialise.
' mzValues holds the keys of the checked boxes. Both the Values setter and the check-changed
' handler keep it in step, and the handler then reports the set through NotifyValueChange.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Data.SqlClient

Imports ZalvaRen.Weltavel.Common

Imports ZalvaRen.Wasp

Public Class QueryControl_CacheObjectSelectionList
    Inherits QueryControl_Base

    Public Sub New(rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow)

        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Scrollable = True

        CheckedListBox = New WebCheckBoxSet(BrowserWindow)
        CheckedListBox.Padding = New Wasp.Padding(5)

        Controls.Add(CheckedListBox)
        Width = Wasp.Width.Absolute(200)
        MaxHeight = Wasp.Height.Absolute(100)
    End Sub

    ''' <summary>
    ''' The list and the selection are emptied first, so calling Initialise again rebuilds them
    ''' rather than appending. mstrTypeObjID must name a type in the cache's CITypes.
    ''' </summary>
    Protected Overrides Sub InitialiseControl(rFindButton As WebButton)
        ListBox.Controls.Clear(True)
        mzValues.Clear()

        Dim teTypeCategory As ItemType.CategoryType = gzSession.Cache.CITypes(mstrTypeObjID).Category
        Select Case FieldType
            Case FieldDef.FieldType.Bucket
                Dim mzItems As BucketCollection = Nothing
                ' A type in the Item category limits the list to the buckets for that type; any
                ' other category shows every cached bucket.
                If teTypeCategory = ItemType.CategoryType.Item Then
                    mzItems = gzSession.Cache.Buckets.GetAllBucketsForType(mstrTypeObjID)
                Else
                    mzItems = gzSession.Cache.Buckets
                End If

                For Each lItem As Bucket In mzItems
                    ' Each checkbox is keyed by the object ID and labelled with the name, so
                    ' Values holds object IDs, not names.
                    Dim loItem As New WebCheckBoxItem(BrowserWindow, Id, lItem.ObjectID, lItem.Name)
                    loItem.Height = Wasp.Height.Absolute(20)
                    ListBox.Controls.Add(loItem)
                Next

            Case FieldDef.FieldType.Status
                Dim mzItems As StatusCollection = Nothing

                ' Item types offer only the statuses in their lifecycle, and other types get every
                ' cached status. Field types other than Bucket and Status leave the list empty.
                If teTypeCategory = ItemType.CategoryType.Item Then
                    mzItems = gzSession.Cache.CITypes(mstrTypeObjID).GetStatusesInLifecycle(gzSession.Cache)
                Else
                    mzItems = gzSession.Cache.Statuses
                End If

                For Each lItem As Status In mzItems
                    Dim loItem As New WebCheckBoxItem(BrowserWindow, Id, lItem.ObjectID, lItem.Name)
                    loItem.Height = Wasp.Height.Absolute(20)
                    ListBox.Controls.Add(loItem)
                Next
        End Select
    End Sub

    Private mzValues As New Strings

    Public Overrides Property Values As Strings
        Get
            Return mzValues
        End Get
        Set(value As Strings)
            ' The selection is rebuilt from what is actually listed: setting {A, X} when only A
            ' has a checkbox checks A and leaves Values as {A}.
            mzValues.Clear()

            For Each loItem As WebCheckBoxItem In ListBox.Controls
                loItem.Checked = value.Contains(loItem.Key)
                If loItem.Checked AndAlso Not mzValues.Contains(loItem.Key) Then mzValues.Add(loItem.Key)
            Next
        End Set
    End Property

    <System.ComponentModel.Category("Sub Controls")>
    <System.ComponentModel.Browsable(True)>
    Public ReadOnly Property ListBox As WebCheckBoxSet
        Get
            Return CheckedListBox
        End Get
    End Property

#Region "Control: CheckedListbox"
    Friend WithEvents CheckedListBox As WebCheckBoxSet
#End Region

#Region "Control: List"
    Private Sub List_ItemCheckChanged(sender As Object, e As CheckBoxSetEventArgs) Handles CheckedListBox.ItemCheckChanged
        Try
            If e.Item.Checked Then
                mzValues.Add(e.Item.Key)
            Else
                mzValues.Remove(e.Item.Key)
            End If

            NotifyValueChange(mzValues.ToString)

        Catch ex As Exception
            Form_ErrorDisplay.DisplayModal(BrowserWindow, WeltavelError.CIM001(ex))
        End Try
    End Sub

    ''' <summary>
    ''' A text/value pair whose ToString returns the text.
    ''' </summary>
    Private Class ListBoxItem
        Public Text As String
        Public Value As String

        Public Sub New(ByVal rstrText As String, ByVal rstrValue As String)
            Text = rstrText
            Value = rstrValue
        End Sub

        Public Overrides Function ToString() As String
            Return Me.Text
        End Function
    End Class
#End Region


End Class
