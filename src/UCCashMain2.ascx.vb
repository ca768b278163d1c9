' A user control that shows, adds, edits and deletes one cashMain2 record through its form
' controls. The host sets PageAction and PageParamsBox; when the action is neither Add nor Edit,
' PreRender loads the record for csmYear and csmNo into the controls and locks the date and memo
' fields. AddData and EditData unlock those fields, SaveData inserts or updates according to
' PageAction, and DeleteData deletes. Each write gathers the control values into a DataTable with
' GetUCDataSource and sends it to CashMain2.AutoUpdateDataToDBSrv. When CheckConnection returns
' True, the write routine commits or rolls back and closes the connection itself.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient


Imports MyCoreTools
Imports MyDBTools.DBSQLTool
Imports MyDBTools.DBBaseTool
Imports MyAutoDataCollection.CollectByAttributes
Imports MyWebTools
Imports MyWebTools.ObjCtrlTool
Imports MyDateTools
Imports MySessionTools
Imports MyExtensionsTools.ExtenNum
Imports MyTools.CTypeTool

Imports MyAutoUpdateDBData.EnumClass
Imports MyExtensionsTools.ExtenString

Imports DB.TrlBatch.DAT.DAL

Partial Public Class UCCashMain2
    Inherits System.Web.UI.UserControl

    Public objGrid3DT As DataTable


    ''' <summary>
    ''' Holds the host's parameters. GetUCDataSource reads "csmKind" from it, so it must be assigned
    ''' before any save or delete.
    ''' </summary>
    Dim objCtrlParamsBox As MyCoreTools.ParamsBox

    Dim enuCtrPageAction As EnumFun.PageAction
    Dim intCtrlCsmYear As Integer
    Dim intCtrlCsmNo As Integer

    Public Property PageParamsBox As MyCoreTools.ParamsBox
        Get
            PageParamsBox = objCtrlParamsBox
        End Get
        Set(value As MyCoreTools.ParamsBox)
            objCtrlParamsBox = value
        End Set
    End Property


    Public Property PageAction As EnumFun.PageAction
        Get
            PageAction = enuCtrPageAction
        End Get
        Set(value As EnumFun.PageAction)
            enuCtrPageAction = value
        End Set
    End Property

    ''' <summary>
    ''' A zero backing value is replaced by the session's default year and kept. After setting 0, a
    ''' read therefore returns SessionManager.Default_Year, not 0.
    ''' </summary>
    Public Property csmYear As Integer
        Get
            If intCtrlCsmYear = 0 Then
                intCtrlCsmYear = SessionManager.Default_Year
            End If
            csmYear = intCtrlCsmYear
        End Get
        Set(value As Integer)
            intCtrlCsmYear = value
        End Set
    End Property


    ''' <summary>
    ''' While the backing value is 0, the number is read from ctl_CsmNo; once nonzero it is cached
    ''' and later edits to that control are not seen. The setter writes both the field and the
    ''' control so they stay in step.
    ''' </summary>
    Public Property csmNo As Integer
        Get
            If intCtrlCsmNo = 0 Then
                intCtrlCsmNo = CStr(ObjCtrlTool.GetCtrlVal(Me, "ctl_CsmNo")).ToMyInteger
            End If
            csmNo = intCtrlCsmNo
        End Get
        Set(value As Integer)
            intCtrlCsmNo = value
            ObjCtrlTool.SetCtrlVal(Me, "ctl_CsmNo", intCtrlCsmNo)

        End Set
    End Property
    Public Property csmCnt As Integer
        Get
            csmCnt = CInt(ObjCtrlTool.GetCtrlVal(Me, "ctl_CsmCnt"))
        End Get
        Set(value As Integer)
            ObjCtrlTool.SetCtrlVal(Me, "ctl_CsmCnt", value)
        End Set
    End Property
    ''' <summary>
    ''' The control holds formatted text. The getter strips the formatting before converting, and
    ''' the setter formats the value again, so a round trip keeps the number.
    ''' </summary>
    Public Property csmMoney As Double
        Get
            csmMoney = CStr(ObjCtrlTool.GetCtrlVal(Me, "ctl_CsmMoney")).ToMyNumberNonFormat.ToMyDouble
        End Get
        Set(value As Double)
            ObjCtrlTool.SetCtrlVal(Me, "ctl_CsmMoney", value.ToString.ToMyNumberFormat)
        End Set
    End Property
    Public Property csmBatchNo As String
        Get
            csmBatchNo = CStr(ObjCtrlTool.GetCtrlVal(Me, "ctl_CsmBatchNo"))
        End Get
        Set(value As String)
            ObjCtrlTool.SetCtrlVal(Me, "ctl_CsmBatchNo", value)
        End Set
    End Property

    ''' <summary>
    ''' CollectData fills the table from the matching controls. A nonempty csmKind from the params
    ''' box is then written into every row, overriding whatever was collected for that column.
    ''' </summary>
    Public Function GetUCDataSource(Optional ByRef parEmptyDT As DataTable = Nothing)

        Dim objCsmKind As String

        Dim objDR As DataRow

        If parEmptyDT Is Nothing Then parEmptyDT = GetEmptyDT()

        CollectData(Me, parEmptyDT)

        objCsmKind = PageParamsBox.Item("csmKind").ToString()
        If objCsmKind <> "" Then

            For Each objDR In parEmptyDT.Rows
                objDR.Item("csmKind") = objCsmKind
            Next
        End If
        Return parEmptyDT

    End Function
    ''' <summary>
    ''' Passed ByRef so a Nothing argument is replaced by an empty table the caller can see. An
    ''' empty table gets one new blank row, so SetDataToCtrl always has row 0 to copy from.
    ''' </summary>
    Public Sub SetUCDataSource(ByRef parDT As DataTable)

        Dim objDR As DataRow
        If parDT Is Nothing Then parDT = GetEmptyDT()

        If parDT.Rows.Count = 0 Then
            objDR = parDT.NewRow()
            parDT.Rows.Add(objDR)
        End If

        SetDataToCtrl(Me, parDT.Rows(0))

    End Sub

    Private Function GetEmptyDT() As DataTable
        GetEmptyDT = CashMain2.GetEmptyDT
    End Function
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'btn status control
        If Not IsPostBack Then
            BtnSaveStatus()
        End If
    End Sub

    ''' <summary>
    ''' PreRender runs after postback event handlers, so in view mode the controls show the stored
    ''' record as it stands after any save. In Add or Edit mode the typed values are left untouched.
    ''' A csmNo of 0 is passed as -1, and an empty result clears the controls.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        If PageAction <> PageAction.Add And PageAction <> PageAction.Edit Then 'cause we are add a new csm in main4

            Dim objTable As DataTable
            Dim objP1 As MyDBTools.DBBaseTool.ParameterCollection
            Dim objCommand As SqlClient.SqlCommand
            Dim objConnection As SqlClient.SqlConnection
            Dim objTransaction As SqlClient.SqlTransaction

            If csmYear = 0 Then csmYear = SessionManager.Default_Year

            objP1 = Nothing

            objCommand = Nothing
            objConnection = Nothing
            objTransaction = Nothing

            objTable = CashMain2.GetSelectDT(csmYear, IIf(csmNo = 0, -1, csmNo), Nothing, Nothing, Nothing, objP1, objCommand, objConnection, objTransaction)


            If objTable.Rows.Count = 0 Then

                ClearCtrlData(Me, objTable)
            Else
                SetDataToCtrl(Me, objTable.Rows(0))
            End If

            BtnSaveStatus()

        End If
    End Sub

    Public Sub AddData()
        TxtClear(True)
        BtnAddStatus()

    End Sub
    Public Sub EditData()
        BtnAddStatus()

    End Sub

    Public Sub DeleteData(Optional parTrans As SqlTransaction = Nothing)

        UpdateDeleteData(parTrans)

    End Sub

    ''' <summary>
    ''' Any validation result other than "OK" is thrown as the exception message. With PageAction
    ''' None, nothing is written.
    ''' </summary>
    Public Sub SaveData(Optional parTrans As SqlTransaction = Nothing)
        Dim objResult As String

        objResult = CheckAllInputData()
        If objResult = "OK" Then

            If enuCtrPageAction = EnumFun.PageAction.Add Then

                Try
                    UpdateAddData(parTrans)
                Catch exp As Exception
                    Throw exp
                End Try
            ElseIf enuCtrPageAction = EnumFun.PageAction.Edit Then

                Try
                    UpdateEditData(parTrans)
                Catch exp As Exception
                    Throw exp
                End Try
            End If
        Else

            Throw New Exception(objResult)
        End If

    End Sub

    ''' <summary>
    ''' Resetting to None makes the next PreRender reload the stored record over any unsaved edits.
    ''' </summary>
    Public Sub CancelData()
        BtnSaveStatus()
        enuCtrPageAction = EnumFun.PageAction.None
    End Sub

    Public Sub BtnAddStatus()

        SetCtrlEnabled(Me, "ctl_CsmSDate", True)
        SetCtrlEnabled(Me, "ctl_CsmEDate", True)
        SetCtrlEnabled(Me, "ctl_CsmMemo", True)

    End Sub

    Public Sub BtnSaveStatus()

        SetCtrlEnabled(Me, "ctl_CsmSDate", False)
        SetCtrlEnabled(Me, "ctl_CsmEDate", False)
        SetCtrlEnabled(Me, "ctl_CsmMemo", False)

    End Sub

    ''' <summary>
    ''' With parReSetFlag True, the key fields are prefilled. The year comes from the session
    ''' default, and the number is the next csmNo within that year from GetDbTableYearInc. The start
    ''' date is today's system date, and the end date is the last day of the session's default month
    ''' in ChtDate format with slashes. Otherwise these fields are blanked. Count, money, batch
    ''' number and memo are cleared in both cases.
    ''' </summary>
    Public Sub TxtClear(Optional ByVal parReSetFlag As Boolean = False)

        If parReSetFlag = True Then
            SetCtrlVal(Me, "ctl_CsmYear", SessionManager.Default_Year)
            SetCtrlVal(Me, "ctl_CsmNo", ToolsFun.MsDbFun.GetDbTableYearInc("cashMain2", "csmYear", SessionManager.Default_Year, "csmNo", 1, False, Nothing, Nothing))
            SetCtrlVal(Me, "ctl_CsmSDate", MyDateTools.DateTool.GetChtSysDate)

            SetCtrlVal(Me, "ctl_CsmEDate", MyTools.DateTool.GetMonthFinishDate(SessionManager.Default_Year, SessionManager.Default_Month, MyTools.DateTool.DateSplitSymbol.Slash, MyTools.DateTool.DateFormatType.ChtDate, False))


        Else
            SetCtrlVal(Me, "ctl_CsmYear", "")
            SetCtrlVal(Me, "ctl_CsmNo", "")
            SetCtrlVal(Me, "ctl_CsmSDate", "")
            SetCtrlVal(Me, "ctl_CsmEDate", "")
        End If

        SetCtrlVal(Me, "ctl_CsmCnt", "")
        SetCtrlVal(Me, "ctl_CsmMoney", "")
        SetCtrlVal(Me, "ctl_CsmBatchNo", "")
        SetCtrlVal(Me, "ctl_CsmMemo", "")

    End Sub

    Private Function CheckAllInputData()
        Dim objResult As String

        objResult = ""

        If objResult & "" = "" Then objResult = "OK"

        CheckAllInputData = objResult

    End Function
    ''' <summary>
    ''' Order matters here. The new batch number is written into ctl_CsmBatchNo before
    ''' GetUCDataSource runs, so it is collected into the inserted row. ChkCsmBatchNo runs after the
    ''' insert so the row already exists for that year and number. All three calls share one
    ''' connection and transaction, so they commit or roll back together.
    ''' </summary>
    Private Function UpdateAddData(Optional parTrans As SqlTransaction = Nothing) As String
        Dim objIfTABool As Boolean
        Dim objCommand As SqlCommand = Nothing
        Dim objConnection As SqlConnection = Nothing

        ' CheckConnection fills the command, connection and transaction ByRef. True means they
        ' belong to this routine, which must commit or roll back and close them. False leaves that
        ' to the caller that passed parTrans.
        objIfTABool = CheckConnection(objCommand, parTrans, objConnection)


        Try

            Me.ctl_CsmBatchNo.Text = DB.MixBatch.DAT.MixBatchFun.GetNewMixBatchNo(csmYear, True, objConnection, parTrans)

            Dim objDT As DataTable = Me.GetUCDataSource
            CashMain2.AutoUpdateDataToDBSrv(objDT, MyAutoUpdateDBData.EnumClass.SqlDMLType.Insert, Nothing, objConnection, parTrans)

            With Me.ctl_CsmBatchNo
                DB.MixBatch.DAT.MixBatchFun.ChkCsmBatchNo(.Text, Me.csmYear, Me.csmNo, True, True, objConnection, parTrans)
            End With

            If objIfTABool Then
                parTrans.Commit()
            End If

            Return "Y"
        Catch ex As Exception
            If objIfTABool Then
                parTrans.Rollback()
            End If
            Throw ex
        Finally
            If objIfTABool Then
                CloseCn(objConnection, objCommand, parTrans)
            End If
        End Try
    End Function

    Private Function UpdateDeleteData(Optional parTrans As SqlTransaction = Nothing) As String
        Dim objIfTABool As Boolean
        Dim objCommand As SqlCommand
        Dim objConnection As SqlConnection

        ' Same ownership rule as in UpdateAddData. The row to delete is built from the current
        ' control values, so the controls must still hold the record's key fields.
        objIfTABool = CheckConnection(objCommand, parTrans, objConnection)

        Try

            Dim objDT As DataTable = Me.GetUCDataSource
            CashMain2.AutoUpdateDataToDBSrv(objDT, MyAutoUpdateDBData.EnumClass.SqlDMLType.Delete, objCommand, objConnection, parTrans)


            If objIfTABool Then
                parTrans.Commit()
            End If

            Return "Y"

        Catch ex As Exception
            If objIfTABool Then
                parTrans.Rollback()
            End If
            Throw ex
        Finally
            If objIfTABool Then
                CloseCn(objConnection, objCommand, parTrans)
            End If
        End Try
    End Function


    Private Function UpdateEditData(Optional parTrans As SqlTransaction = Nothing) As String
        Dim objIfTABool As Boolean
        Dim objCommand As SqlCommand
        Dim objConnection As SqlConnection

        ' Same ownership rule as in UpdateAddData. The update row is built from the controls, so
        ' csmYear and csmNo must identify the stored record.
        objIfTABool = CheckConnection(objCommand, parTrans, objConnection)


        Try

            Dim objDT As DataTable = Me.GetUCDataSource
            CashMain2.AutoUpdateDataToDBSrv(objDT, MyAutoUpdateDBData.EnumClass.SqlDMLType.Update, objCommand, objConnection, parTrans)

            If objIfTABool Then
                parTrans.Commit()
            End If

            Return "Y"

        Catch ex As Exception
            If objIfTABool Then
                parTrans.Rollback()
            End If
            Throw ex
        Finally
            If objIfTABool Then
                CloseCn(objConnection, objCommand, parTrans)
            End If
        End Try
    End Function


End Class
