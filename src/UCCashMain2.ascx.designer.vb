Option Strict On
Option Explicit On


Partial Public Class UCCashMain2

    '''<summary>
    '''ctl_CsmYear 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents ctl_CsmYear As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_CsmCnt 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents ctl_CsmCnt As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_CsmMoney 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents ctl_CsmMoney As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_CsmSDate 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents ctl_CsmSDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_CsmBatchNo 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents ctl_CsmBatchNo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_CsmMemo 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents ctl_CsmMemo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_CsmNo 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents ctl_CsmNo As Global.System.Web.UI.HtmlControls.HtmlInputHidden
End Class
