' Stands in for the maker's libraries MyWebTools and MyAutoDataCollection: only the members
' that the controls call.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Namespace MyWebTools

    ''' <summary>Reads and sets a control found by ID under a control (a user control or a grid
    ''' row). An ID that is not there is no error: reading gives "" and the rest do nothing.</summary>
    Public Class ObjCtrlTool
        Public Shared Function GetCtrlVal(parCtrl As Control, parID As String) As Object
            Dim objCtrl As Control = parCtrl.FindControl(parID)
            If TypeOf objCtrl Is ICheckBoxControl Then Return CType(objCtrl, ICheckBoxControl).Checked.ToString()
            If TypeOf objCtrl Is ITextControl Then Return CType(objCtrl, ITextControl).Text
            If TypeOf objCtrl Is HtmlInputControl Then Return CType(objCtrl, HtmlInputControl).Value
            Return ""
        End Function

        ''' <summary>A check box is checked by "1" or "True".</summary>
        Public Shared Sub SetCtrlVal(parCtrl As Control, parID As String, parValue As Object)
            Dim objCtrl As Control = parCtrl.FindControl(parID)
            Dim strValue As String = If(parValue Is Nothing, "", parValue.ToString())
            If TypeOf objCtrl Is ICheckBoxControl Then
                CType(objCtrl, ICheckBoxControl).Checked = (strValue = "1" OrElse strValue = "True")
            ElseIf TypeOf objCtrl Is ITextControl Then
                CType(objCtrl, ITextControl).Text = strValue
            ElseIf TypeOf objCtrl Is HtmlInputControl Then
                CType(objCtrl, HtmlInputControl).Value = strValue
            End If
        End Sub

        Public Shared Sub SetCtrlEnabled(parCtrl As Control, parID As String, parEnabled As Boolean)
            Dim objCtrl As Control = parCtrl.FindControl(parID)
            If TypeOf objCtrl Is WebControl Then CType(objCtrl, WebControl).Enabled = parEnabled
            If TypeOf objCtrl Is HtmlControl Then CType(objCtrl, HtmlControl).Disabled = Not parEnabled
        End Sub

        Public Shared Sub SetCtrlVisible(parCtrl As Control, parID As String, parVisible As Boolean)
            Dim objCtrl As Control = parCtrl.FindControl(parID)
            If objCtrl IsNot Nothing Then objCtrl.Visible = parVisible
        End Sub
    End Class

    Public Class WebMsgBox
        ''' <summary>Shows the message on the current page as an alert.</summary>
        Public Shared Sub Show(parMessage As String)
            Dim objPage As Page = CType(HttpContext.Current.Handler, Page)
            objPage.ClientScript.RegisterStartupScript(GetType(WebMsgBox), "WebMsgBox",
                "alert(" & HttpUtility.JavaScriptStringEncode(parMessage, True) & ");", True)
        End Sub
    End Class

End Namespace

Namespace MyAutoDataCollection

    ''' <summary>Moves values between a table's columns and the controls whose ID is "ctl_" and
    ''' the column name. A blank value is a null; a number column takes the text as a number.</summary>
    Public Class CollectByAttributes
        ''' <summary>Adds one row to the table from the controls under parCtrl.</summary>
        Public Shared Sub CollectData(parCtrl As Control, parDT As DataTable)
            Dim objDR As DataRow = parDT.NewRow()
            For Each objCol As DataColumn In parDT.Columns
                Dim strValue As String = CStr(MyWebTools.ObjCtrlTool.GetCtrlVal(parCtrl, "ctl_" & objCol.ColumnName))
                If strValue = "" Then
                    objDR(objCol) = DBNull.Value
                ElseIf objCol.DataType Is GetType(String) Then
                    objDR(objCol) = strValue
                Else
                    objDR(objCol) = CDbl(strValue)
                End If
            Next
            parDT.Rows.Add(objDR)
        End Sub

        Public Shared Sub SetDataToCtrl(parCtrl As Control, parDR As DataRow)
            For Each objCol As DataColumn In parDR.Table.Columns
                MyWebTools.ObjCtrlTool.SetCtrlVal(parCtrl, "ctl_" & objCol.ColumnName, parDR(objCol))
            Next
        End Sub

        Public Shared Sub ClearCtrlData(parCtrl As Control, parDT As DataTable)
            For Each objCol As DataColumn In parDT.Columns
                MyWebTools.ObjCtrlTool.SetCtrlVal(parCtrl, "ctl_" & objCol.ColumnName, "")
            Next
        End Sub

        Public Class MultipleData
            ''' <summary>Adds one row to the table for each data row of the grid.</summary>
            Public Shared Sub CollectData(parGrid As GridView, parDT As DataTable)
                For Each objRow As GridViewRow In parGrid.Rows
                    CollectByAttributes.CollectData(objRow, parDT)
                Next
            End Sub
        End Class
    End Class

End Namespace
