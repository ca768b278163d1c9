Partial Public Class UCCashDtl2

    '''<summary>
    '''control savescrollpos.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents savescrollpos As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''control GV_cashDtl2.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents GV_cashDtl2 As Global.System.Web.UI.WebControls.GridView
End Class
