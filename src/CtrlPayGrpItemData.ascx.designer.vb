Option Strict On
Option Explicit On


Partial Public Class CtrlPayGrpItemData

    '''<summary>
    '''GridView1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將欄位宣告從設計檔移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents GridView1 As Global.System.Web.UI.WebControls.GridView

    '''<summary>
    '''BtnLoadItem 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''若要進行修改，請將欄位宣告從設計檔移到程式碼後置檔。
    '''</remarks>
    Protected WithEvents BtnLoadItem As Global.System.Web.UI.WebControls.Button
End Class
