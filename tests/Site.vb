Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

' The tests share the site's sessions and the stand-in's output, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The site that scripts/test starts (OMMOBILE_URL), and what the stand-in writes to its output (OMMOBILE_LOG).
''' </summary>
Public Module Site
    Public ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("OMMOBILE_URL"), "http://127.0.0.1:8081/")
    Private ReadOnly Tokens As New List(Of String)

    ''' <summary>GET, or POST of a url-encoded form, without following redirects or keeping cookies.</summary>
    Public Function Request(path As String, Optional form As String = Nothing, Optional cookie As String = Nothing) As HttpResponseMessage
        Using client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .UseCookies = False}) With {.BaseAddress = New Uri(BaseUrl)}
            Dim message As New HttpRequestMessage(If(form Is Nothing, HttpMethod.Get, HttpMethod.Post), path)
            If form IsNot Nothing Then message.Content = New StringContent(form, System.Text.Encoding.UTF8, "application/x-www-form-urlencoded")
            If cookie IsNot Nothing Then message.Headers.Add("Cookie", cookie)
            Return client.SendAsync(message).Result
        End Using
    End Function

    Public Function Text(response As HttpResponseMessage) As String
        Return response.Content.ReadAsStringAsync().Result
    End Function

    Public Function Send(query As String) As String
        Return Text(Request("SendMessage.aspx?" & query))
    End Function

    ''' <summary>The hidden fields of a page that posts itself on; an access token among them is signed out after the test.</summary>
    Public Function Fields(page As String) As Dictionary(Of String, String)
        Dim result = Regex.Matches(page, "name=""([^""]*)"" value=""([^""]*)""").Cast(Of Match)().ToDictionary(
            Function(m) m.Groups(1).Value, Function(m) WebUtility.HtmlDecode(m.Groups(2).Value))
        If result.ContainsKey("AccessToken") Then Tokens.Add(result("AccessToken"))
        Return result
    End Function

    ''' <summary>Signs in a directory user (password "key-pw") and returns what Login.aspx posts to Default.aspx.</summary>
    Public Function SignIn(user As String) As Dictionary(Of String, String)
        Return Fields(Text(Request("Login.aspx", String.Format("username={0}&password={0}-pw&issubmit=true", user))))
    End Function

    Public Function Form(fields As Dictionary(Of String, String)) As String
        Return String.Join("&", fields.Select(Function(f) f.Key & "=" & Uri.EscapeDataString(f.Value)))
    End Function

    ''' <summary>The messages that the stand-in writes while SendMessage.aspx answers the query.</summary>
    Public Function Sent(query As String) As String()
        Dim before = Messages().Length
        Send(query)
        Return Messages().Skip(before).ToArray()
    End Function

    Private Function Messages() As String()
        Return IO.File.ReadAllLines(Environment.GetEnvironmentVariable("OMMOBILE_LOG")).
            Where(Function(l) l.StartsWith("OM message: ")).Select(Function(l) l.Substring(12)).ToArray()
    End Function

    Public Sub SignOutAll()
        For Each token In Tokens
            Send("type=10&sessionkey=" & token)
        Next
        Tokens.Clear()
    End Sub
End Module

''' <summary>A test against the site, whose sign-ins end with it.</summary>
Public MustInherit Class SiteTest
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Site.SignOutAll()
    End Sub
End Class
