Imports LSPro.Apps.OM.LSPLOL.PlatformUtil.Tools
Imports OM
Imports OM.LSPro
Imports System.Text
Imports System.Web
Imports System.Web.UI


Partial Public Class Login
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Filled from the remember-me cookie on a first GET. _ErrorMessage accumulates validation
    ''' messages, each ending with &lt;br/&gt;.
    ''' </summary>
    Public _UserName As String = String.Empty
    Public _PassWord As String = String.Empty
    Public _IsRememberMe As Boolean = True
    Public _ErrorMessage As String = String.Empty

    ''' <summary>
    ''' On a submit, Page_Load validates and calls LSPro.Login, then writes a self-submitting form.
    ''' The form posts the login result to Default.aspx on success, or an error back to Login.aspx.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim OMAUTH As HttpCookie

        If Not Page.IsPostBack Then

            ' Read before CleanCookie below expires it, so the stored values are captured from
            ' this request first.
            OMAUTH = Request.Cookies.Get("OMMOBILEBROAUTH")
            If OMAUTH IsNot Nothing Then
                Dim oCrypt As New Crypt()
                Me._UserName = OMAUTH.Values.Item("OMMOBILEBROUSERNAME")
                Me._PassWord = oCrypt.decrypt(OMAUTH.Values.Item("OMMOBILEBROPASSWORD"))
                Me._IsRememberMe = True


            End If

        End If

        ' expire cookie if exist
        CleanCookie()

        Dim issubmit As String = Request("issubmit")
        ' Only the literal "true" triggers processing; any other value renders the normal page.
        If issubmit = "true" Then
            ' new from username is not empty
            If String.IsNullOrEmpty(Request("username")) Then
                Me._ErrorMessage &= "Username is required<br/>"
            End If

            ' validataion password is not empty
            If String.IsNullOrEmpty(Request("password")) Then
                Me._ErrorMessage &= "Password is required<br/>"
            End If


            Dim html As New StringBuilder

            Dim hiddenFields As New StringBuilder

            Dim action As String = "Login.aspx"

            ' Login is attempted only when both required fields are present.
            If String.IsNullOrEmpty(Me._ErrorMessage) Then
                Dim loginobj = OM.LSPro.Login(Request("username"), Request("password"))
                If loginobj IsNot Nothing Then

                    If loginobj.Status = LoginStatus.Succeeded Then
                        ' Only a successful login reissues the cookie that CleanCookie expired.
                        RememberMe()

                        Dim type = loginobj.[GetType]()
                        ' Each public property of the login result becomes a hidden field named
                        ' after it. Default.aspx then reads AccessToken, DisplayName, UserKey and
                        ' the rest from Request by those names.
                        For Each info As System.Reflection.PropertyInfo In type.GetProperties()
                            hiddenFields.AppendFormat("<input type=hidden name=""{0}"" value=""{1}"" />", HttpUtility.HtmlEncode(info.Name), HttpUtility.HtmlEncode(info.GetValue(loginobj, Nothing)))
                        Next

                        action = "Default.aspx"

                    Else
                        Me._ErrorMessage = "Invalid Login"
                    End If
                Else
                    ' A Nothing result is reported as a connection failure, while a non-success
                    ' status is reported as invalid credentials.
                    Me._ErrorMessage = "Link server not connected"
                End If
            End If

            If Not String.IsNullOrEmpty(Me._ErrorMessage) Then
                hiddenFields.AppendFormat("<input type=hidden name=""{0}"" value=""{1}"" />", "error", HttpUtility.HtmlEncode(Me._ErrorMessage))
            End If


            ' The values travel in a POST body instead of a URL.
            html.AppendFormat("<html><body><form id=""f"" name=""f"" action=""{0}"" method=""post"">", action)
            html.Append(hiddenFields.ToString())

            html.Append("</form>")
            html.Append("<script>document.getElementById(""f"").submit();</script>")
            Response.Write(html.ToString())
            ' Ends the response so the page's own markup is not rendered after the form.
            Response.End()

        End If 'end issubmit

    End Sub

    ''' <summary>
    ''' A cookie is deleted by sending it back with an expiry date in the past.
    ''' </summary>
    Private Sub CleanCookie()
        Dim oExistCookie As HttpCookie = Request.Cookies.Get("OMMOBILEBROAUTH")
        If oExistCookie IsNot Nothing Then
            oExistCookie.Expires = DateTime.Now.AddDays(-1)
            Response.Cookies.Add(oExistCookie)
        End If
    End Sub

    Private Sub RememberMe()
        ' An HTML checkbox posts "on" when checked.
        If Request("rememberme") = "on" Then

            Dim user As String = Request("username")
            Dim pass As String = Request("password")
            If Not String.IsNullOrEmpty(user) And Not String.IsNullOrEmpty(pass) Then
                Dim oAUTH As New HttpCookie("OMMOBILEBROAUTH")
                Dim oCrypt As New Crypt()

                oAUTH.Values.Add("OMMOBILEBROUSERNAME", user)
                oAUTH.Values.Add("OMMOBILEBROPASSWORD", oCrypt.encrypt(pass))
                ' HttpOnly hides the cookie from page script; Secure is set only on HTTPS
                ' requests. The cookie lasts 30 days.
                oAUTH.HttpOnly = True
                oAUTH.Secure = Request.IsSecureConnection
                oAUTH.Expires = DateTime.Now.AddDays(30)
                Response.Cookies.Add(oAUTH)

            End If

        End If
    End Sub


End Class
