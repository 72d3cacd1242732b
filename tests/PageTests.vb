Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' Every access token that Fields picks up is signed out with type=10 when SiteTest disposes, so no
''' session outlives its test; tests run one at a time because the whole site shares one session
''' table.
''' </summary>
Public Class PageTests
    Inherits SiteTest

    <Fact>
    Public Sub SignIn_PostsTheLoginResultToDefault()
        ' A form makes this a POST; a successful sign-in answers with a form aimed at Default.aspx
        ' whose hidden fields mirror the LoginResult, with Gender as the enum name.
        Dim page = Text(Request("Login.aspx", "username=alice&password=alice-pw&issubmit=true"))
        Assert.Contains("action=""Default.aspx""", page)
        Dim f = Fields(page)
        Assert.Equal("Succeeded", f("Status"))
        Assert.Equal("alice", f("UserKey"))
        Assert.Equal("Alice Archer", f("DisplayName"))
        Assert.Equal("Sales", f("GroupName"))
        Assert.Equal("Female", f("Gender"))
        Assert.NotEmpty(f("AccessToken"))
    End Sub

    <Fact>
    Public Sub SignIn_Errors_ArePostedBackToLoginWhichShowsThem()
        ' With both fields empty, each missing-field message ends in its own <br/>, and the form
        ' goes back to Login.aspx with the text in a hidden error field.
        Dim empty = Text(Request("Login.aspx", "username=&password=&issubmit=true"))
        Assert.Contains("action=""Login.aspx""", empty)
        Assert.Equal("Username is required<br/>Password is required<br/>", Fields(empty)("error"))
        ' A wrong password makes LSPro.Login answer Status Failed, which the page reports as
        ' Invalid Login.
        Assert.Equal("Invalid Login", Fields(Text(Request("Login.aspx", "username=alice&password=bob-pw&issubmit=true")))("error"))
        ' On a plain GET the error query value, with + decoded to a space, is shown inside a
        ' paragraph.
        Assert.Contains(">Invalid Login</p>", Text(Request("Login.aspx", "error=Invalid+Login")))
    End Sub

    <Fact>
    Public Sub SignIn_WithoutTheUserDirectory_SaysLinkServerNotConnected()
        Dim directory = Environment.GetEnvironmentVariable("OM_USER_DIRECTORY")
        ' With the directory file renamed, ReadDirectory finds no file and Login returns Nothing
        ' rather than a Failed result; the page reports that as no link server.
        IO.File.Move(directory, directory & ".away")
        Try
            Assert.Equal("Link server not connected", Fields(Text(Request("Login.aspx", "username=alice&password=alice-pw&issubmit=true")))("error"))
        Finally
            ' Restored in Finally so that a failed assertion cannot leave every later sign-in
            ' without its directory.
            IO.File.Move(directory & ".away", directory)
        End Try
    End Sub

    <Fact>
    Public Sub RememberMe_KeepsTheSignInForTheNextVisitOnly()
        Dim signIn = Request("Login.aspx", "username=bob&password=bob-pw&rememberme=on&issubmit=true")
        ' Called only so that the access token is recorded and signed out after the test.
        Fields(Text(signIn))
        Dim attributes = signIn.Headers.GetValues("Set-Cookie").Single(Function(c) c.StartsWith("OMMOBILEBROAUTH="))
        ' Keeps just name=value and drops expires and HttpOnly, as a browser does when it sends
        ' the cookie back.
        Dim cookie = attributes.Split(";"c)(0)
        Assert.Contains("OMMOBILEBROUSERNAME=bob&", cookie)
        Assert.DoesNotContain("bob-pw", cookie)
        Assert.Contains("HttpOnly", attributes)
        Assert.True(DateTime.Parse(Regex.Match(attributes, "expires=([^;]+)").Groups(1).Value) > DateTime.Now.AddDays(1))

        ' Returning with the cookie fills both the username and password boxes, so the password
        ' can be recovered from the cookie; the same response sends the cookie back already
        ' expired, so the visit after this finds nothing.
        Dim visit = Request("Login.aspx", cookie:=cookie)
        Dim page = Text(visit)
        Assert.Contains("id=""username"" value=""bob""", page)
        Assert.Contains("id=""password"" value=""bob-pw""", page)
        Dim expired = visit.Headers.GetValues("Set-Cookie").Single(Function(c) c.StartsWith("OMMOBILEBROAUTH="))
        Assert.True(DateTime.Parse(Regex.Match(expired, "expires=([^;]+)").Groups(1).Value) < DateTime.Now)

        Dim forgotten = Request("Login.aspx", "username=bob&password=bob-pw&issubmit=true")
        Fields(Text(forgotten))
        ' Headers.Contains is checked first because GetValues throws when the header is absent.
        Assert.False(forgotten.Headers.Contains("Set-Cookie") AndAlso forgotten.Headers.GetValues("Set-Cookie").Any(Function(c) c.StartsWith("OMMOBILEBROAUTH=")))
    End Sub

    <Fact>
    Public Sub ContactList_GroupsTheOnlineUsersThenListsTheOfflineOnes()
        SignIn("erin")
        ' Dave's ChangeStatus (type 11) is the literal text {0} away; the check on Dave's entry
        ' expects the braces unchanged, so the page must print the status without formatting it.
        Send("type=11&status=%7B0%7D+away&sessionkey=" & SignIn("dave")("AccessToken"))
        SignIn("carol")
        Dim alice = SignIn("alice")
        Dim page = Text(Request("Default.aspx", Form(alice)))
        ' Every marker must be found (no -1) and in rising order: engineering's heading and member
        ' before support's, carol before dave although dave signed in first, then the offline
        ' divider and bob, who never signed in.
        Dim order = {"gcname='engineering'", "liuserkey='erin'", "gcname='support'", "liuserkey='carol'", "liuserkey='dave'",
                     "id='offlinedivider'", "liuserkey='bob'"}.Select(Function(s) page.IndexOf(s)).ToArray()
        Assert.DoesNotContain(-1, order)
        Assert.Equal(order.OrderBy(Function(i) i), order)
        ' alice is the viewer, and GetOnlineUsers leaves out the caller's own key.
        Assert.DoesNotContain("liuserkey='alice'", page)
        Assert.Contains("<img src='images/male_big.gif' /><h3 >Dave Diaz&nbsp;({0} away)&nbsp;</h3>", page)
        Assert.Contains("<a href=""javascript:WEBACTION.openOffWindow('bob');""><img src='images/male_big.gif' /><h3  class='offline-user' >Bob Baker</h3>", page)
        Assert.Contains("$(""#userkey"").html(""Alice Archer"");", page)
        Assert.Contains("UserCollection.addUser(", page)
        Assert.Contains("WEBACTION.EncKey=""" & alice("AccessToken") & """;", page)

        ' Without the posted sign-in fields, Default.aspx answers 302 to the login page.
        Dim anonymous = Request("Default.aspx")
        Assert.Equal(HttpStatusCode.Found, anonymous.StatusCode)
        Assert.EndsWith("/Login.aspx", anonymous.Headers.Location.ToString())
    End Sub

    <Fact>
    Public Sub Header_ShowsTheNameAndTheLogoutButtonOnceSignedIn()
        Dim carol = SignIn("carol")
        Dim page = Text(Request("Default.aspx", Form(carol)))
        Assert.Contains("<h1>OM&nbsp;-&nbsp;Carol Chen</h1>", page)
        ' The logout link carries the access token in its query string; the login page shows no
        ' such link.
        Assert.Contains("<a href=""Logout.aspx?sessionkey=" & carol("AccessToken") & """ data-role=""button""", page)
        Assert.DoesNotContain("Logout.aspx", Text(Request("Login.aspx")))
    End Sub

    <Fact>
    Public Sub Logout_EndsTheSessionAndReturnsToLogin()
        Dim token = SignIn("dave")("AccessToken")
        Dim response = Request("Logout.aspx?sessionkey=" & token)
        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        Assert.EndsWith("/Login.aspx", response.Headers.Location.ToString())
        ' The session is gone, so type=102 with the same token gets the {} reply for an unknown
        ' token; Dispose later posts type=10 for it again, which only yields LoggedOut false.
        Assert.Equal("{}", Send("type=102&sessionkey=" & token))
    End Sub
End Class
