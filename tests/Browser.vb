Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Text.RegularExpressions

''' <summary>The example page as a browser sees it: GET, then POST back with the form's fields
''' and the session cookie; and the SQL Server stand-in's tables, read with parameters.</summary>
Public Class Browser
    Private ReadOnly objClient As New HttpClient()
    Private ReadOnly strUrl As String
    Public Page As String

    Public Sub New(strQuery As String)
        strUrl = ConfigurationManager.AppSettings("PageUrl") & strQuery
        Page = objClient.GetStringAsync(strUrl).Result
    End Sub

    ''' <summary>Posts the form as a click on the button, with the fields given as name, value pairs.</summary>
    Public Sub Click(strButton As String, ParamArray strFields() As String)
        Dim dicForm As New Dictionary(Of String, String)
        For Each objInput As Match In Regex.Matches(Page, "<input[^>]*>")
            Dim strType As String = Attribute(objInput.Value, "type")
            If objInput.Value.Contains("disabled") OrElse strType = "submit" OrElse
               (strType = "checkbox" AndAlso Not objInput.Value.Contains("checked")) Then Continue For
            dicForm(Attribute(objInput.Value, "name")) = If(strType = "checkbox", "on", Net.WebUtility.HtmlDecode(Attribute(objInput.Value, "value")))
        Next
        dicForm(strButton) = strButton
        For i As Integer = 0 To strFields.Length - 1 Step 2
            dicForm(strFields(i)) = strFields(i + 1)
        Next
        Page = objClient.PostAsync(strUrl, New FormUrlEncodedContent(dicForm)).Result.Content.ReadAsStringAsync().Result
    End Sub

    ''' <summary>The first input whose id holds strId.</summary>
    Public Function Input(strId As String) As String
        Return Regex.Match(Page, "<input[^>]*id=""[^""]*" & strId & "[^>]*>").Value
    End Function

    Public Function Value(strId As String) As String
        Return Attribute(Input(strId), "value")
    End Function

    Private Shared Function Attribute(strTag As String, strName As String) As String
        Return Regex.Match(strTag, " " & strName & "=""([^""]*)""").Groups(1).Value
    End Function

    Public Shared Function Sql(strSql As String, ParamArray objArgs() As Object) As DataTable
        Using objCn As New SqlConnection(ConfigurationManager.ConnectionStrings("TrlBatch").ConnectionString)
            Dim objCmd As New SqlCommand(strSql, objCn)
            For i As Integer = 0 To objArgs.Length - 1
                objCmd.Parameters.AddWithValue("@p" & i, objArgs(i))
            Next
            Dim objDT As New DataTable
            Call New SqlDataAdapter(objCmd).Fill(objDT)
            Return objDT
        End Using
    End Function
End Class
