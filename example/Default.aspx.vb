' The example host page: it hands the two controls their parameters, year, number, session key
' and page action, and calls their Add, Edit, Save, Delete and Cancel. The query string gives
' year, no, mode ("2" is review), csmKind and pass ("1" sets DtlPass).
Imports System.Web.UI.WebControls
Imports MyCoreTools
Imports DB.TrlBatch.DAT.DAL

Public Class DefaultPage
    Inherits System.Web.UI.Page

    Private Const SessionKey As String = "TrlBatchLines"

    Protected WithEvents ucMain As UCCashMain2
    Protected WithEvents ucDtl As UCCashDtl2
    Protected WithEvents btnAdd, btnEdit, btnSave, btnDelete, btnCancel, btnAddLine As Button
    Protected txtWordNum, txtMoney As TextBox
    Protected lblMessage As Label

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim objParams As New ParamsBox
        objParams("mode") = Request.QueryString("mode") & ""
        objParams("csmKind") = Request.QueryString("csmKind") & ""
        ucMain.PageParamsBox = objParams
        ucDtl.PageParamsBox = objParams
        ucMain.csmYear = CInt(Val(Request.QueryString("year")))
        ' The number is kept in the header's hidden field after the first load.
        If Not IsPostBack Then ucMain.csmNo = CInt(Val(Request.QueryString("no")))
        ucDtl.SessionID = SessionKey
        ucDtl.DtlPass = (Request.QueryString("pass") = "1")
        SetAction(If(ViewState("PageAction"), EnumFun.PageAction.Normal))
    End Sub

    Private Sub SetAction(parAction As EnumFun.PageAction)
        ViewState("PageAction") = parAction
        ucMain.PageAction = parAction
        ucDtl.PageAction = parAction
        ucDtl.csmYear = ucMain.csmYear
        ucDtl.csmNo = ucMain.csmNo
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        SetAction(EnumFun.PageAction.Add)
        ucMain.AddData()
        ucDtl.AddData()
        Session(SessionKey) = CashDtl2.GetEmptyDT()
    End Sub

    Private Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        SetAction(EnumFun.PageAction.Edit)
        ucMain.EditData()
        ucDtl.EditData()
    End Sub

    ''' <summary>Gives the batch being added or edited a new line, through Session(SessionID).</summary>
    Private Sub btnAddLine_Click(sender As Object, e As EventArgs) Handles btnAddLine.Click
        Dim objDT As DataTable = Session(SessionKey)
        Dim objDR As DataRow = objDT.NewRow()
        objDR("csmYear") = ucMain.csmYear
        objDR("csmNo") = ucMain.csmNo
        objDR("acmWordNum") = txtWordNum.Text
        If txtMoney.Text <> "" Then objDR("acvMoney") = txtMoney.Text
        objDT.Rows.Add(objDR)
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Try
            ucMain.csmMoney = ucDtl.GetTotalMoney
            ucMain.csmCnt = ucDtl.GetDataCnt
            ucMain.SaveData()
            ucDtl.SaveData()
            SetAction(EnumFun.PageAction.Normal)
        Catch ex As Exception
            lblMessage.Text = ex.Message
        End Try
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        ucMain.DeleteData()
        ucDtl.DeleteData()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ucMain.CancelData()
        ucDtl.CancelData()
        ViewState.Remove("PageAction")
    End Sub
End Class
