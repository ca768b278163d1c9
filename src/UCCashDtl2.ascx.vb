' A user control that lists and edits the detail rows of one cash record, chosen by csmYear and
' csmNo, in the grid GV_cashDtl2. In Add or Edit mode the grid binds to a DataTable kept in
' session under the key given through SessionID. On every load, SaveGridData reads the posted grid
' back into objGridDT, sets the flag columns to "1" or "0" and numbers rows that have no order
' value. In other modes PreRender reloads the rows from the CashDtl2 data layer. SaveData and
' DeleteData write through that layer, inside the caller's transaction or an inner one, and an
' edit runs as a delete followed by an add.
Imports MyCoreTools
Imports MyCoreTools.EnumFun
Imports MyCoreTools.ParamsBox
Imports MyCoreTools.ICheckAllInputData
Imports MySessionTools.SessionManager
Imports MyWebTools.WebTools
Imports MyWebTools.ObjCtrlTool
Imports MyExtensionsTools.ExtensionCollection
Imports DB.TrlBatch.DAT.DAL
Imports MyAutoUpdateDBData.EnumClass

Public Class UCCashDtl2
    Inherits System.Web.UI.UserControl

    Public objSqlCn As SqlClient.SqlConnection
    ''' <summary>
    ''' Session key for the grid's table in Add and Edit mode; EditData and BindGridData both need
    ''' it set first.
    ''' </summary>
    Dim strCtrlSessionID As String

    Dim objCtrlParamsBox As ParamsBox
    Dim enuCtrPageAction As PageAction

    Dim intCtrlCsmYear As Integer
    Dim intCtrlCsmNo As Integer
    ''' <summary>
    ''' When True, RowDataBound enables each row's reject flag and reject cause controls instead of
    ''' disabling them.
    ''' </summary>
    Dim bolCtrlDtlPass As Boolean = False

    ''' <summary>
    ''' Working table, filled from the grid on postback or from the database outside Add and Edit.
    ''' </summary>
    Dim objGridDT As DataTable
    Public strModFlag As String

    Public Property PageParamsBox() As ParamsBox
        Get
            Return objCtrlParamsBox
        End Get
        Set(ByVal value As ParamsBox)
            objCtrlParamsBox = value
        End Set
    End Property

    Public Property PageAction() As PageAction
        Get
            Return enuCtrPageAction
        End Get
        Set(ByVal value As PageAction)
            enuCtrPageAction = value
        End Set
    End Property

    Public Property csmYear() As Integer
        Get
            ' A zero year is replaced by Default_Year and stored, so later reads and the
            ' data-layer calls all use the same year.
            If intCtrlCsmYear = 0 Then
                intCtrlCsmYear = Default_Year
            End If
            Return intCtrlCsmYear
        End Get
        Set(ByVal Value As Integer)
            intCtrlCsmYear = Value
        End Set
    End Property

    Public Property csmNo() As Integer
        Get
            Return intCtrlCsmNo
        End Get
        Set(ByVal value As Integer)
            intCtrlCsmNo = value
        End Set
    End Property

    Public Property GridDataSource() As DataTable
        Get
            Return objGridDT
        End Get
        Set(ByVal value As DataTable)
            objGridDT = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the posted grid values again before returning, so edits made on this postback are
    ''' included.
    ''' </summary>
    Public ReadOnly Property GetDataSource() As DataTable
        Get
            Call SaveGridData()
            Return objGridDT
        End Get
    End Property

    Public ReadOnly Property GetTotalMoney() As Double
        Get
            Dim sumMoney As Double = 0
            Call SaveGridData()
            ' Val reads a leading number and treats an empty cell as 0, so "12.5" and "" add up to
            ' 12.5.
            For i As Integer = 0 To objGridDT.Rows.Count - 1
                sumMoney += Val(objGridDT.Rows(i)("acvMoney") & "")
            Next

            Return sumMoney
        End Get
    End Property

    Public ReadOnly Property GetDataCnt() As Integer
        Get
            ' No fresh read of the grid here, so the count is that of the table as last filled.
            Return objGridDT.Rows.Count
        End Get
    End Property

    Public WriteOnly Property SessionID() As String
        Set(ByVal value As String)
            strCtrlSessionID = value
        End Set
    End Property

    Public WriteOnly Property DtlPass() As Boolean
        Set(ByVal Value As Boolean)
            bolCtrlDtlPass = Value
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If objGridDT Is Nothing Then
            objGridDT = GetEmptyDT()
        End If

        strModFlag = Me.PageParamsBox.Get_Mode

        ' In Add and Edit the posted values are read during Load, so event handlers that run later
        ' see the user's edits.
        Select Case Me.PageAction
            Case PageAction.Add, PageAction.Edit
                Call SaveGridData()

        End Select

    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' Outside Add and Edit, including after CancelData sets Cancel, stored rows replace any
        ' posted values. A zero csmNo is sent as -1.
        If Me.PageAction <> PageAction.Add AndAlso Me.PageAction <> PageAction.Edit Then

            If csmYear = 0 Then csmYear = Default_Year
            objGridDT = DB.TrlBatch.DAT.DAL.CashDtl2.GetSelectDT(csmYear, IIf(csmNo = 0, -1, csmNo))

        End If

        ' Runs after all event handlers, so the grid shows the mode that any save or cancel on
        ' this request left behind.
        Call BindGridData()

    End Sub

    Private Function GetCtrlEnabled() As Boolean
        If Me.PageAction = PageAction.Add OrElse Me.PageAction = PageAction.Edit Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub SaveGridData()
        If objGridDT Is Nothing Then
            objGridDT = GetEmptyDT()
        End If

        ' Old rows are removed first, so the table holds only the rows just read from the grid.
        objGridDT.Clear()

        MyAutoDataCollection.CollectByAttributes.MultipleData.CollectData(GV_cashDtl2, objGridDT)

        For Each objRow As DataRow In objGridDT.Rows
            ' A checked box posts "True". "True" and "1" become "1", and any other value,
            ' including empty, becomes "0".
            If objRow("csmPassFlag") = "True" OrElse objRow("csmPassFlag") & "" = "1" Then
                objRow("csmPassFlag") = "1"
            Else
                objRow("csmPassFlag") = "0"
            End If

            If objRow("csmRejectFlag") = "True" OrElse objRow("csmRejectFlag") & "" = "1" Then
                objRow("csmRejectFlag") = "1"
            Else
                objRow("csmRejectFlag") = "0"
            End If
        Next

        Dim maxOrderFlag As Integer = 0
        ' The descending sort puts the highest csmOrderFlag first, so rows already numbered
        ' keep their numbers and new ones continue after it. An empty grid or all-empty flags
        ' leave the maximum at 0. The filter of an earlier call is cleared first.
        objGridDT.DefaultView.RowFilter = ""
        objGridDT.DefaultView.Sort = " csmOrderFlag Desc "

        If (objGridDT.DefaultView.Count > 0) Then
            maxOrderFlag = Val(objGridDT.DefaultView(0)("csmOrderFlag") & "")
        End If

        ' Only rows still without an order value stay in the view.
        objGridDT.DefaultView.RowFilter = "IsNull(csmOrderFlag, 0) =0 "

        ' A row that gets a number leaves the filtered view, so the loop starts at the end and the
        ' lower indexes stay valid. For example, with a maximum of 3 and two new rows, index 1
        ' gets 5 and index 0 gets 4.
        For i As Integer = objGridDT.DefaultView.Count - 1 To 0 Step -1
            objGridDT.DefaultView(i)("csmOrderFlag") = maxOrderFlag + i + 1
        Next

    End Sub

    Private Sub BindGridData()
        With GV_cashDtl2
            If Me.PageAction = PageAction.Add OrElse Me.PageAction = PageAction.Edit Then
                ' The session table is bound, not objGridDT, so the displayed rows are those that
                ' EditData stored.
                .DataSource = Session(strCtrlSessionID)
            Else
                .DataSource = objGridDT
            End If

            .DataBind()
        End With
    End Sub

    Private Function GetEmptyDT() As DataTable
        Return DB.TrlBatch.DAT.DAL.CashDtl2.GetEmptyDT()
    End Function

    Private Sub GV_cashDtl2_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles GV_cashDtl2.RowDataBound

        ' A DtlPass pass unlocks only the reject columns. Otherwise those controls are locked, and
        ' the mode picks which of the two AcmWordNum controls is shown.
        If bolCtrlDtlPass Then
            SetCtrlEnabled(e.Row, "ctl_CsmRejectFlag", True)
            SetCtrlEnabled(e.Row, "ctl_CsmRejectCause", True)

        Else
            ' Mode "2" shows the HLdgAcmWordNum control and hides LBdgAcmWordNum. Every other mode
            ' does the reverse.
            If PageParamsBox.Get_Mode = "2" Then
                SetCtrlVisible(e.Row, "HLdgAcmWordNum", True)
                SetCtrlVisible(e.Row, "LBdgAcmWordNum", False)
            Else
                SetCtrlVisible(e.Row, "HLdgAcmWordNum", False)
                SetCtrlVisible(e.Row, "LBdgAcmWordNum", True)
            End If

            SetCtrlEnabled(e.Row, "ctl_CsmRejectFlag", False)
            SetCtrlEnabled(e.Row, "ctl_CsmRejectCause", False)

        End If

    End Sub

    Public Sub AddData()
        TxtClear(True)
        BtnAddStatus()
    End Sub

    Public Sub EditData()
        ' Loads the stored rows and puts them in session, so the Add or Edit bind that follows
        ' shows them.
        objGridDT = CashDtl2.GetSelectDT(csmYear, IIf(csmNo = 0, -1, csmNo))
        Session(strCtrlSessionID) = objGridDT
        BtnAddStatus()
    End Sub

    Public Sub DeleteData(Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing)
        Call UpdateDeleteData(parTrans)
    End Sub

    Public Sub SaveData(Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing)
        Dim strChk As String

        ' Any result other than "OK" is thrown as the exception message, and nothing is written.
        strChk = CheckAllInputData()
        If strChk = "OK" Then
            ' After a save in Add or Edit the action returns to Normal, so the next PreRender
            ' reloads the rows from the database. Other actions write nothing.
            If enuCtrPageAction = EnumFun.PageAction.Add Then
                Try
                    UpdateAddData(parTrans)
                    BtnSaveStatus()
                    enuCtrPageAction = EnumFun.PageAction.Normal
                Catch ex As Exception
                    Throw ex
                End Try
            ElseIf enuCtrPageAction = EnumFun.PageAction.Edit Then
                Try
                    UpdateEditData(parTrans)
                    BtnSaveStatus()
                    enuCtrPageAction = EnumFun.PageAction.Normal
                Catch ex As Exception
                    Throw ex
                End Try

            End If
        Else
            Throw New Exception(strChk)
        End If

    End Sub

    Public Sub CancelData()
        BtnSaveStatus()
        ' Cancel is neither Add nor Edit, so PreRender drops the unsaved grid values and reloads
        ' the stored rows.
        enuCtrPageAction = EnumFun.PageAction.Cancel
    End Sub

    Public Sub BtnAddStatus()
    End Sub

    Public Sub BtnSaveStatus()
    End Sub

    Public Sub TxtClear(Optional ByVal parReSetFlag As Boolean = False)
    End Sub

    ''' <summary>
    ''' As written, the result is "OK", which SaveData treats as passing.
    ''' </summary>
    Private Function CheckAllInputData(Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing)
        Dim strCheckResult As String = "OK"

        If strCheckResult & "" = "" Then
            strCheckResult = "OK"
        End If

        Return strCheckResult
    End Function

    Private Sub UpdateAddData(Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing)
        Dim isInnerTrans As Boolean
        Dim objCmd As SqlClient.SqlCommand
        Dim objCn As SqlClient.SqlConnection = Nothing

        objCmd = Nothing
        ' When CheckConnection reports an inner transaction, this method commits, rolls back
        ' and closes it itself. Otherwise the caller's transaction is left open. Errors go back
        ' to the caller either way.
        isInnerTrans = MyDBTools.DBSQLTool.CheckConnection(objCmd, parTrans, objCn)

        Try
            ' Reads the grid again so the rows sent to the database match the latest posted
            ' values.
            SaveGridData()
            DB.TrlBatch.DAT.DAL.CashDtl2.AutoUpdateDataToDBSrv(objGridDT, SqlDMLType.Add, objCmd, objCn, parTrans)
            If isInnerTrans Then parTrans.Commit()
        Catch ex As Exception
            If isInnerTrans Then
                parTrans.Rollback()
            End If
            Throw ex
        Finally
            If isInnerTrans Then MyDBTools.DBSQLTool.CloseCn(objCn, objCmd, parTrans)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the stored detail rows for the current csmYear and csmNo.
    ''' </summary>
    Private Sub UpdateDeleteData(Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing)
        Dim isInnerTrans As Boolean
        Dim objCmd As SqlClient.SqlCommand
        Dim objCn As SqlClient.SqlConnection = Nothing

        objCmd = Nothing
        isInnerTrans = MyDBTools.DBSQLTool.CheckConnection(objCmd, parTrans, objCn)

        Try
            SaveGridData()
            DB.TrlBatch.DAT.DAL.CashDtl2.DeleteData(csmYear, csmNo, 0, objCmd, objCn, parTrans)
            If isInnerTrans Then parTrans.Commit()
        Catch ex As Exception
            ' Here an error inside an inner transaction is rolled back and shown as a message, not
            ' thrown. An error in the caller's transaction is passed back to the caller.
            If isInnerTrans Then
                parTrans.Rollback()
                MyWebTools.WebMsgBox.Show(ex.Message)
            Else
                Throw ex
            End If
        Finally
            If isInnerTrans Then MyDBTools.DBSQLTool.CloseCn(objCn, objCmd, parTrans)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the stored rows with the grid's rows by deleting and then adding.
    ''' </summary>
    Private Sub UpdateEditData(Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing)
        Dim isInnerTrans As Boolean
        Dim objCmd As SqlClient.SqlCommand
        Dim objCn As SqlClient.SqlConnection = Nothing

        objCmd = Nothing
        isInnerTrans = MyDBTools.DBSQLTool.CheckConnection(objCmd, parTrans, objCn)

        Try
            ' Both steps receive the same parTrans, so the commit or rollback here covers the
            ' delete and the add together.
            UpdateDeleteData(parTrans)
            UpdateAddData(parTrans)
            If isInnerTrans Then parTrans.Commit()
        Catch ex As Exception
            If isInnerTrans Then
                parTrans.Rollback()
            End If
            Throw ex
        Finally
            If isInnerTrans Then MyDBTools.DBSQLTool.CloseCn(objCn, objCmd, parTrans)
        End Try
    End Sub

End Class
