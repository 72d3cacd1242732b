Option Strict On
Option Explicit On


Partial Public Class Header

    '''<summary>
    '''litLogout control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litLogout As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''litName control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litName As Global.System.Web.UI.WebControls.Literal
End Class
