Imports OM
Imports OM.LSPro
Imports System.Text
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Web.UI

Public Class _Default
    Inherits System.Web.UI.Page

    Dim _lists As StringBuilder
    Dim _script As New StringBuilder

    ''' <summary>
    ''' Page_Load fetches online and offline users, builds one divider per distinct online group
    ''' followed by that group's users, then one "Offline Users" divider followed by offline users.
    ''' The counter index grows across both parts, so each user gets a distinct anchor. For example,
    ''' two online users in group A and one offline user get indices 1, 2 and 3.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim jss As New JavaScriptSerializer()
        Dim AccessToken As String = Request("AccessToken")

        ' The signed-in user's own record, serialized to JSON for the client script below;
        ' UserStatus is always empty here.
        Dim data As Object = New With {
             .AccessToken = Request("AccessToken"),
             .DisplayName = Request("DisplayName"),
             .UserKey = Request("UserKey"),
             .GroupName = Request("GroupName"),
             .Gender = Request("Gender"),
             .UserStatus = String.Empty
            }

        ' Either call may return Nothing, and every later use of these arrays is guarded for that
        ' case.
        Dim online = OM.LSPro.GetOnlineUsers(AccessToken)
        Dim offline = OM.LSPro.GetOfflineUsers(AccessToken)

        Dim groups As New List(Of OM.Group)
        Dim index As Integer

        ' add user collection script
        Me._script.Append("<script>$('#OM').live('pageinit',function (event) { var userData;")

        Dim IsAdd As Boolean

        Me._lists = New StringBuilder

        If (online IsNot Nothing) Then


            ' Users are sorted by DisplayName before grouping, so the nested loop below lists the
            ' users inside each group alphabetically.
            online = (From u In online
                    Order By u.DisplayName).ToArray

            For Each u As User In online
                ' Linear scan of the groups collected so far, so each GroupName is added only the
                ' first time it is seen.
                IsAdd = (From g As Group In groups
                                                   Where g.GroupName = u.GroupName).Count = 0
                If IsAdd Then
                    groups.Add(New Group() With {.GroupName = u.GroupName})
                End If
            Next
        End If

        ' Groups are ordered by name so the dividers render alphabetically.
        If groups.Count > 0 Then
            groups = (From g In groups
                        Order By g.GroupName).ToList

        End If

        ' Each group rescans every online user, so the cost is groups × users.
        For Each g As Group In groups

            AppendGroup(g)

            If online IsNot Nothing Then
                For Each u As User In online
                    If u.GroupName = g.GroupName Then
                        index += 1
                        AppendUser(index, u)
                        ' add user collection script
                        AddUserCollectionScript(u)
                    End If
                Next
            End If
        Next

        ' The offline divider is emitted only when at least one offline user exists.
        If offline IsNot Nothing Then
            ' fixed name is display
            If offline.Count > 0 Then
                AppendGroup(New Group() With {.GroupName = "Offline Users"})
            End If

            offline = (From u In offline
             Order By u.DisplayName).ToArray

            For Each u As User In offline
                index += 1
                ' Overwriting GroupName makes AppendUser choose the offline link and CSS class. It
                ' also puts the fixed name into the JSON sent to UserCollection.
                u.GroupName = "Offline Users"
                AppendUser(index, u)
                ' add user collection script
                AddUserCollectionScript(u)
            Next
        End If

        Me.litUsers.Text = Me._lists.ToString()

        ' Values are JavaScript-string-encoded so they sit inside double-quoted literals without
        ' ending them.
        Me._script.AppendFormat("WEBACTION.EncKey=""{0}"";", HttpUtility.JavaScriptStringEncode(AccessToken))

        Me._script.AppendFormat("WEBACTION.UserKey=""{0}"";", HttpUtility.JavaScriptStringEncode(Request("UserKey")))

        ' DisplayName is HTML-encoded because jQuery .html() parses it as markup. It is then
        ' JS-encoded for the string literal.
        Me._script.AppendFormat("$(""#userkey"").html(""{0}"");", HttpUtility.JavaScriptStringEncode(HttpUtility.HtmlEncode(Request("DisplayName"))))

        Me._script.AppendFormat("var data={0};", jss.Serialize(data))
        ' Reassigns data.UserKey from the request as a string literal after the serialized object
        ' is declared.
        Me._script.AppendFormat("data.UserKey=""{0}"";", HttpUtility.JavaScriptStringEncode(Request("UserKey")))

        Me._script.Append("UserCollection.addUser(data);")

        ' init is appended after every addUser call, including the current user's, so the
        ' collection is full when it runs.
        Me._script.Append("WEBACTION.init();")

        Me._script.Append("});</script>")

        Me.litScript.Text = Me._script.ToString()

    End Sub

    ''' <summary>
    ''' Serializes the whole User object as JSON and registers it client-side, so any change to the
    ''' user must happen before this call.
    ''' </summary>
    Private Sub AddUserCollectionScript(ByVal user As User)
        Dim jss As New JavaScriptSerializer()
        Me._script.AppendFormat("userData={0};", jss.Serialize(user))
        Me._script.Append("UserCollection.addUser(userData);")
    End Sub

    Private Sub AppendUser(ByVal index As Integer, ByVal u As User)
        ' usergroupname is lowercased to match the gcname attribute that AppendGroup writes for
        ' the divider.
        Me._lists.Append("<li class='user_detail' liuserkey='" + HttpUtility.HtmlEncode(u.UserKey) + "' usergroupname='" + HttpUtility.HtmlEncode(u.GroupName.ToLower()) + "'>")

        Dim icon As String = "male_big.gif"
        If u.Gender = Gender.Female Then
            icon = "female_big.gif"
        End If

        ' The quotes are part of the value because href={0} below is unquoted. For example, index
        ' 3 yields "#chat-window-3?index=3".
        Dim userurl As String = String.Format("""#chat-window-{0}?index={1}""", index, index)
        If (u.GroupName = "Offline Users") Then
            ' UserKey is JS-encoded for the quoted argument, then HTML-encoded because it sits
            ' inside an attribute.
            userurl = String.Format("""javascript:WEBACTION.openOffWindow('{0}');""", HttpUtility.HtmlEncode(HttpUtility.JavaScriptStringEncode(u.UserKey)))
        End If

        Dim image = String.Format("<img src='images/{0}' />", icon)

        ' The {2} placeholder exists only when UserStatus is non-empty, so otherwise the status
        ' argument is ignored.
        Me._lists.AppendFormat("<a href={0}>" + image + "<h3 " & IIf(u.GroupName = "Offline Users", " class='offline-user' ", String.Empty) & ">{1}" & IIf(u.UserStatus <> "", "&nbsp;({2})&nbsp;", String.Empty) & "</h3>", userurl, HttpUtility.HtmlEncode(u.DisplayName), HttpUtility.HtmlEncode(u.UserStatus))

        Me._lists.AppendFormat("<p class='pstatus' userkey=""{0}"">", IIf(u.PersonalStatus <> "", HttpUtility.HtmlEncode(u.PersonalStatus), String.Empty))
        Me._lists.Append("</p></a></li>")


    End Sub

    Private Sub AppendGroup(ByVal g As Group)
        ' Every divider is clickable and calls WEBACTION.hideGroup with itself.
        Me._lists.Append("<li ishide='false' onclick='javascript:WEBACTION.hideGroup(this);'")
        If g.GroupName = "Offline Users" Then
            Me._lists.Append(" id='offlinedivider'")
        End If

        ' The offline divider alone gets the extra offline class, its own id and theme f.
        Me._lists.Append(" data-role='list-divider' gcname='" + HttpUtility.HtmlEncode(g.GroupName.ToLower()) & "' class='group " & IIf(g.GroupName = "Offline Users", " offline'", "'"))
        If g.GroupName = "Offline Users" Then
            Me._lists.Append(" data-theme='f'")
        End If

        Me._lists.Append("><span class='ui-icon ui-icon-arrow-d ui-icon-shadow'></span>" + HttpUtility.HtmlEncode(g.GroupName) & "<span class='ui-li-count'></span>")
        Me._lists.Append("</li>")

    End Sub

    ' check user login
    Protected Sub Page_PreInit(sender As Object, e As System.EventArgs) Handles Me.PreInit

        ' PreInit runs before Load. A one-argument Redirect ends the response, so requests without
        ' a token never reach the user fetch.
        If String.IsNullOrEmpty(Request("AccessToken")) Then
            Response.Redirect("Login.aspx")
        End If

    End Sub

End Class
