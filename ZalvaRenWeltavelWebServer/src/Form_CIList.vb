' Wraps UserControl_CiList in a vertical-box form so a list of items can be opened in a browser
' window from a key list, a query or already loaded live objects. Each shared Display overload
' builds the form, initialises the inner list with that source, sets the title and shows it.
' Update notifications received by the form go straight to the inner list.
Imports ZalvaRen.Wasp
Imports ZalvaRen.Weltavel.Common

Public Class Form_CIList
    Inherits WebForm
    Implements IUpdateHandler

    Friend WithEvents CiList As UserControl_CiList
    Public Sub New(ByVal rBrowserWindow As WebBrowserWindow)
        MyBase.New(rBrowserWindow, LayoutType.vbox)

        InitializeComponent()

    End Sub

    Private Sub InitializeComponent()


        MyBase.IconCls = CStr("x-fa fa-bars")

        CiList = New UserControl_CiList(MyBase.BrowserWindow)
        CiList.Flex = 1

        Me.Controls.Add(CiList)

    End Sub


    Public Shared Function Display(rBrowserWindow As WebBrowserWindow, rzCIandVersionIDs As KeyList, Optional rTitle As String = "Item List") As Form_CIList

        Dim frm = New Form_CIList(rBrowserWindow)
        frm.CiList.Initialize(rzCIandVersionIDs, "")
        frm.Title = rTitle
        frm.Show()

        Return frm
    End Function

    Public Shared Function Display(rBrowserWindow As WebBrowserWindow, rzCIQuery As CIQuery, Optional rTitle As String = "Item List") As Form_CIList

        Dim frm = New Form_CIList(rBrowserWindow)
        Dim liReturn = frm.CiList.Initialize(rzCIQuery, "")
        ' Only the query overload checks the Initialize result. A level above Moderate returns
        ' Nothing without showing the form, so callers of this overload must allow for a null
        ' result.
        If liReturn > WeltavelError.ErrorLevel.Moderate Then
            Return Nothing
        End If


        frm.Title = rTitle
        frm.Show()

        Return frm
    End Function


    Public Shared Function Display(rBrowserWindow As WebBrowserWindow, rzCIs As LiveObjects, Optional rTitle As String = "Item List") As Form_CIList

        Dim frm = New Form_CIList(rBrowserWindow)
        frm.CiList.Initialize(rzCIs, "")
        frm.Title = rTitle
        frm.Show()

        Return frm
    End Function


    Public Sub UpdateHandler(reAction As ObjectAction, rstrObjID As String, rzWeltavelObject As WeltavelObject) Implements IUpdateHandler.UpdateHandler

        CiList.UpdateHandler(reAction, rstrObjID, rzWeltavelObject)
    End Sub



End Class
