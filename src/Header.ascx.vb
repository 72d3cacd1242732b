Imports System.Web

Public Class Header
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Defaults to "OM" unless the hosting page sets it.
    ''' </summary>
    Public Property Title As String = "OM"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not String.IsNullOrEmpty(Request("AccessToken")) Then
            Dim AccessToken As String = Request("AccessToken")

            Me.litName.Text = "&nbsp;-&nbsp;" & HttpUtility.HtmlEncode(Request("DisplayName"))
            ' The token is URL-encoded for the query string, then HTML-encoded for the attribute;
            ' data-ajax false forces a full page load.
            Me.litLogout.Text = "<a href=""Logout.aspx?sessionkey=" + HttpUtility.HtmlEncode(HttpUtility.UrlEncode(AccessToken)) & """ data-role=""button"" data-theme=""a"" data-ajax=""false"">Logout</a>"
        End If

    End Sub
End Class
