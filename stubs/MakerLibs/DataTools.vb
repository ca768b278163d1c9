' Stands in for the maker's libraries MyDBTools and ToolsFun: only the members that the
' controls and their data layer call.
Imports System.Collections.Generic
Imports System.Configuration
Imports System.Data.SqlClient

Namespace MyDBTools

    Public Class DBSQLTool
        ''' <summary>With no transaction handed in, opens a connection from the connection string
        ''' "TrlBatch", begins a transaction, hands both back and returns True. Else takes the
        ''' connection of the transaction handed in and returns False. Either way parCmd is a new
        ''' command on that connection and transaction.</summary>
        Public Shared Function CheckConnection(ByRef parCmd As SqlCommand, ByRef parTrans As SqlTransaction, ByRef parCn As SqlConnection) As Boolean
            Dim bolOwn As Boolean = parTrans Is Nothing
            If bolOwn Then
                parCn = New SqlConnection(ConfigurationManager.ConnectionStrings("TrlBatch").ConnectionString)
                parCn.Open()
                parTrans = parCn.BeginTransaction()
            Else
                parCn = parTrans.Connection
            End If
            parCmd = parCn.CreateCommand()
            parCmd.Transaction = parTrans
            Return bolOwn
        End Function

        ''' <summary>Closes what CheckConnection opened; a transaction not committed is rolled back.</summary>
        Public Shared Sub CloseCn(parCn As SqlConnection, parCmd As SqlCommand, parTrans As SqlTransaction)
            If parCmd IsNot Nothing Then parCmd.Dispose()
            If parTrans IsNot Nothing Then parTrans.Dispose()
            If parCn IsNot Nothing Then parCn.Close()
        End Sub
    End Class

    Public Class DBBaseTool
        ''' <summary>SQL parameter values by name, without the "@".</summary>
        Public Class ParameterCollection
            Inherits Dictionary(Of String, Object)
        End Class
    End Class

End Namespace

Namespace ToolsFun

    Public Class MsDbFun
        ''' <summary>The next number of a year in a table: its highest number plus the step, or the
        ''' step when the year has none. parOption is not used here (the controls pass False).</summary>
        Public Shared Function GetDbTableYearInc(parTable As String, parYearField As String, parYear As Integer,
                                                 parNoField As String, parStep As Integer, parOption As Boolean,
                                                 parCn As SqlConnection, parTrans As SqlTransaction) As Integer
            Dim objCmd As SqlCommand = Nothing
            Dim bolOwn As Boolean = MyDBTools.DBSQLTool.CheckConnection(objCmd, parTrans, parCn)
            Try
                objCmd.CommandText = "SELECT COALESCE(MAX(" & parNoField & "), 0) + @step FROM " & parTable & " WHERE " & parYearField & " = @year"
                objCmd.Parameters.AddWithValue("@step", parStep)
                objCmd.Parameters.AddWithValue("@year", parYear)
                GetDbTableYearInc = CInt(objCmd.ExecuteScalar())
                If bolOwn Then parTrans.Commit()
            Finally
                If bolOwn Then MyDBTools.DBSQLTool.CloseCn(parCn, objCmd, parTrans)
            End Try
        End Function
    End Class

End Namespace
