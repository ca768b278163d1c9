' The data layer of the cash batch: the tables cashMain2 (header) and cashDtl2 (lines) of
' schema.sql, and the batch numbers, through System.Data.SqlClient with parameters.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports MyAutoUpdateDBData.EnumClass
Imports MyDBTools.DBBaseTool
Imports MyDBTools.DBSQLTool

Namespace Global.DB.TrlBatch.DAT.DAL

    Friend Module TableTool
        ''' <summary>A table of the columns given as name and type, in pairs.</summary>
        Public Function NewTable(ParamArray parColumns() As Object) As DataTable
            Dim objDT As New DataTable
            For i As Integer = 0 To parColumns.Length - 1 Step 2
                objDT.Columns.Add(CStr(parColumns(i)), CType(parColumns(i + 1), Type))
            Next
            Return objDT
        End Function

        ''' <summary>Runs parSql once for each parameter set, on the transaction handed in, or on a
        ''' connection and transaction of its own when none is. With parDT, the rows are read into it.</summary>
        Public Function RunSql(parSql As String, parSets As IEnumerable(Of ParameterCollection), parDT As DataTable,
                               parCn As SqlConnection, parTrans As SqlTransaction) As DataTable
            Dim objCmd As SqlCommand = Nothing
            Dim bolOwn As Boolean = CheckConnection(objCmd, parTrans, parCn)
            Try
                objCmd.CommandText = parSql
                For Each objP As ParameterCollection In parSets
                    objCmd.Parameters.Clear()
                    For Each strName As String In objP.Keys
                        objCmd.Parameters.AddWithValue("@" & strName, objP(strName))
                    Next
                    If parDT Is Nothing Then objCmd.ExecuteNonQuery() Else Call New SqlDataAdapter(objCmd).Fill(parDT)
                Next
                If bolOwn Then parTrans.Commit()
                Return parDT
            Finally
                If bolOwn Then CloseCn(parCn, objCmd, parTrans)
            End Try
        End Function

        ''' <summary>Inserts (Add, Insert), updates or deletes every row of parDT by its key columns.</summary>
        Public Sub WriteRows(parDT As DataTable, parTable As String, parKeys() As String, parType As SqlDMLType,
                             parCn As SqlConnection, parTrans As SqlTransaction)
            Dim lstColumns As New List(Of String)
            For Each objCol As DataColumn In parDT.Columns
                lstColumns.Add(objCol.ColumnName)
            Next
            Dim strWhere As String = " WHERE " & String.Join(" AND ", Array.ConvertAll(parKeys, Function(c) c & " = @" & c))
            Dim strSql As String = "INSERT INTO " & parTable & " (" & String.Join(", ", lstColumns) & ") VALUES (@" & String.Join(", @", lstColumns) & ")"
            If parType = SqlDMLType.Delete Then strSql = "DELETE FROM " & parTable & strWhere
            If parType = SqlDMLType.Update Then
                strSql = "UPDATE " & parTable & " SET " & String.Join(", ", lstColumns.FindAll(Function(c) Array.IndexOf(parKeys, c) < 0).ConvertAll(Function(c) c & " = @" & c)) & strWhere
            End If

            Dim lstSets As New List(Of ParameterCollection)
            For Each objDR As DataRow In parDT.Rows
                Dim objP As New ParameterCollection
                lstColumns.ForEach(Sub(c) objP(c) = objDR(c))
                lstSets.Add(objP)
            Next
            RunSql(strSql, lstSets, Nothing, parCn, parTrans)
        End Sub

        Public Function Params(parYear As Integer, parNo As Integer) As ParameterCollection
            Return New ParameterCollection From {{"csmYear", parYear}, {"csmNo", parNo}}
        End Function
    End Module

    ''' <summary>The header of a cash batch, keyed by year and number.</summary>
    Public Class CashMain2
        Public Shared Function GetEmptyDT() As DataTable
            Return NewTable("csmYear", GetType(Integer), "csmNo", GetType(Integer), "csmKind", GetType(String),
                            "csmCnt", GetType(Integer), "csmMoney", GetType(Double), "csmSDate", GetType(String),
                            "csmEDate", GetType(String), "csmBatchNo", GetType(String), "csmMemo", GetType(String))
        End Function

        ''' <summary>The header of one year and number; parP gets the parameters it was read with.
        ''' The controls pass Nothing for the three conditions between, and none is applied.</summary>
        Public Shared Function GetSelectDT(parYear As Integer, parNo As Integer, parCond1 As Object, parCond2 As Object, parCond3 As Object,
                                           ByRef parP As ParameterCollection, parCmd As SqlCommand, parCn As SqlConnection, parTrans As SqlTransaction) As DataTable
            parP = Params(parYear, parNo)
            Return RunSql("SELECT * FROM cashMain2 WHERE csmYear = @csmYear AND csmNo = @csmNo", {parP}, GetEmptyDT(), parCn, parTrans)
        End Function

        Public Shared Sub AutoUpdateDataToDBSrv(parDT As DataTable, parType As SqlDMLType, parCmd As SqlCommand, parCn As SqlConnection, parTrans As SqlTransaction)
            WriteRows(parDT, "cashMain2", {"csmYear", "csmNo"}, parType, parCn, parTrans)
        End Sub
    End Class

    ''' <summary>The lines of a cash batch, keyed by year, number and order number.</summary>
    Public Class CashDtl2
        Public Shared Function GetEmptyDT() As DataTable
            Return NewTable("csmYear", GetType(Integer), "csmNo", GetType(Integer), "csmOrderFlag", GetType(Integer),
                            "acmWordNum", GetType(String), "acvMoney", GetType(Double), "csmPassFlag", GetType(String),
                            "csmRejectFlag", GetType(String), "csmRejectCause", GetType(String))
        End Function

        ''' <summary>The lines of one year and number, in order.</summary>
        Public Shared Function GetSelectDT(parYear As Integer, parNo As Integer) As DataTable
            Return RunSql("SELECT * FROM cashDtl2 WHERE csmYear = @csmYear AND csmNo = @csmNo ORDER BY csmOrderFlag",
                          {Params(parYear, parNo)}, GetEmptyDT(), Nothing, Nothing)
        End Function

        Public Shared Sub AutoUpdateDataToDBSrv(parDT As DataTable, parType As SqlDMLType, parCmd As SqlCommand, parCn As SqlConnection, parTrans As SqlTransaction)
            WriteRows(parDT, "cashDtl2", {"csmYear", "csmNo", "csmOrderFlag"}, parType, parCn, parTrans)
        End Sub

        ''' <summary>Removes the line of that order number, or with 0 every line of the batch.</summary>
        Public Shared Sub DeleteData(parYear As Integer, parNo As Integer, parOrderFlag As Integer, parCmd As SqlCommand, parCn As SqlConnection, parTrans As SqlTransaction)
            Dim objP As ParameterCollection = Params(parYear, parNo)
            objP("csmOrderFlag") = parOrderFlag
            RunSql("DELETE FROM cashDtl2 WHERE csmYear = @csmYear AND csmNo = @csmNo AND (@csmOrderFlag = 0 OR csmOrderFlag = @csmOrderFlag)",
                   {objP}, Nothing, parCn, parTrans)
        End Sub
    End Class

End Namespace

Namespace Global.DB.MixBatch.DAT

    ''' <summary>Batch numbers, which the batches of every kind in a year share.</summary>
    Public Class MixBatchFun
        ''' <summary>One above the highest batch number of the year (parFlag, True from the controls, is not used).</summary>
        Public Shared Function GetNewMixBatchNo(parYear As Integer, parFlag As Boolean, parCn As SqlConnection, parTrans As SqlTransaction) As String
            Return CStr(DB.TrlBatch.DAT.DAL.RunSql("SELECT COALESCE(MAX(CAST(csmBatchNo AS int)), 0) + 1 FROM cashMain2 WHERE csmYear = @csmYear",
                                                   {New ParameterCollection From {{"csmYear", parYear}}}, New DataTable, parCn, parTrans).Rows(0)(0))
        End Function

        ''' <summary>Throws unless the batch number is stored in the year for batch parCsmNo alone
        ''' (the two flags, True from the controls, are not used).</summary>
        Public Shared Sub ChkCsmBatchNo(parBatchNo As String, parYear As Integer, parCsmNo As Integer, parFlag1 As Boolean, parFlag2 As Boolean,
                                        parCn As SqlConnection, parTrans As SqlTransaction)
            Dim objDT As DataTable = DB.TrlBatch.DAT.DAL.RunSql("SELECT csmNo FROM cashMain2 WHERE csmYear = @csmYear AND csmBatchNo = @csmBatchNo",
                                                                {New ParameterCollection From {{"csmYear", parYear}, {"csmBatchNo", parBatchNo}}}, New DataTable, parCn, parTrans)
            If objDT.Rows.Count <> 1 OrElse CInt(objDT.Rows(0)(0)) <> parCsmNo Then
                Throw New Exception("Batch number " & parBatchNo & " of year " & parYear & " is not held by batch " & parCsmNo & " alone.")
            End If
        End Sub
    End Class

End Namespace
