Imports OM.LSPro

Partial Public Class Logout
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


        ' post security logout
        OM.LSPro.Logout(Request("sessionkey"))

        Response.Redirect("Login.aspx")
    End Sub

End Class
