''' <summary>
''' The example host page: it hands both controls their keys and work status before they load,
''' keeps the status across postbacks and calls the controls' public methods from its buttons.
''' </summary>
Public Class _Default
    Inherits System.Web.UI.Page

    Protected TxtAcmYear, TxtAcmNo, TxtAcmNo1, TxtAtkCode, TxtAcpPayYear, TxtAcpPayNo, TxtAcpPayNo1 As TextBox
    Protected CtrlGrpItemData1 As CtrlGrpItemData
    Protected CtrlPayGrpItemData1 As CtrlPayGrpItemData

    ''' <summary>
    ''' The control whose Restore button was pressed, restored after it has bound in PreRender.
    ''' </summary>
    Dim objRestore As Object

    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        For Each objCtrl As Object In New Object() {CtrlGrpItemData1, CtrlPayGrpItemData1}
            objCtrl.intCtrlAcmYear = Val(TxtAcmYear.Text)
            objCtrl.intCtrlAcmNo = Val(TxtAcmNo.Text)
            objCtrl.intCtrlAcmNo1 = Val(TxtAcmNo1.Text)
            objCtrl.strCtrlAtkCode = TxtAtkCode.Text
        Next
        CtrlPayGrpItemData1.intCtrlAcpPayYear = Val(TxtAcpPayYear.Text)
        CtrlPayGrpItemData1.intCtrlAcpPayNo = Val(TxtAcpPayNo.Text)
        CtrlPayGrpItemData1.intCtrlAcpPayNo1 = Val(TxtAcpPayNo1.Text)
        CtrlGrpItemData1.strCtrlWorkStatus = ViewState("G") & ""
        CtrlPayGrpItemData1.strCtrlWorkStatus = ViewState("P") & ""
        AddHandler CtrlPayGrpItemData.GetCurrentAcmNo1Val, AddressOf PayGetCurrentAcmNo1Val
    End Sub

    Private Sub PayGetCurrentAcmNo1Val()
        CtrlPayGrpItemData1.intCtrlAcmNo1 = Val(TxtAcmNo1.Text)
    End Sub

    Public Sub Btn_Command(ByVal sender As Object, ByVal e As CommandEventArgs)
        Dim objCtrl As Object = If(e.CommandArgument = "P", CObj(CtrlPayGrpItemData1), CtrlGrpItemData1)
        Select Case e.CommandName
            Case "Add"
                objCtrl.strCtrlWorkStatus = "add"
                objCtrl.AddData()
            Case "Edit"
                objCtrl.strCtrlWorkStatus = "edit"
                objCtrl.EditData()
            Case "Save"
                objCtrl.SaveData()
            Case "Cancel"
                objCtrl.CancelData()
            Case "Delete"
                objCtrl.DeleteData()
            Case "Restore"
                objRestore = objCtrl
        End Select
    End Sub

    Private Sub Page_PreRenderComplete(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRenderComplete
        If objRestore IsNot Nothing Then objRestore.DataList_Restore()
        ViewState("G") = CtrlGrpItemData1.strCtrlWorkStatus
        ViewState("P") = CtrlPayGrpItemData1.strCtrlWorkStatus
    End Sub

    Private Sub Page_Unload(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Unload
        RemoveHandler CtrlPayGrpItemData.GetCurrentAcmNo1Val, AddressOf PayGetCurrentAcmNo1Val
    End Sub

End Class
