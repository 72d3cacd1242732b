Imports System.Web.Script.Serialization

''' <summary>
''' Type values up to 16 are LS_MODE numbers (0 Chat, 3 GroupUserAdd, 10 Logout, 15 Buzz), while 101
''' to 105 are the page's own actions: offline list, online list, group chat message, group chat
''' invite and profile image. Sent counts the OM message lines before and after one request, so each
''' expected array is exactly what that request wrote, in mode/from/to/text/gckey/subject form.
''' </summary>
Public Class SendMessageTests
    Inherits SiteTest

    Private Shared Function Keys(json As String) As String()
        ' Takes a JSON array of users and keeps each UserKey in array order; the {} reply is not
        ' an array and is compared as text instead.
        Return New JavaScriptSerializer().Deserialize(Of List(Of Dictionary(Of String, Object)))(json).Select(Function(u) CStr(u("UserKey"))).ToArray()
    End Function

    <Fact>
    Public Sub OnlineAndOfflineUsers_AreJsonArrays_OrAnEmptyObjectWithoutASession()
        Dim carol = SignIn("carol")("AccessToken")
        SignIn("erin")
        ' The online list holds every session but the caller's own, so carol sees only erin; the
        ' offline list holds the directory users without a session, in directory-file order. Both
        ' depend on earlier tests having signed out.
        Assert.Equal({"erin"}, Keys(Send("type=102&sessionkey=" & carol)))
        Assert.Equal({"alice", "bob", "dave"}, Keys(Send("type=101&sessionkey=" & carol)))
        ' For a token without a session LSPro returns Nothing, and the page answers {}.
        Assert.Equal("{}", Send("type=102&sessionkey=nobody"))
        Assert.Equal("{}", Send("type=101&sessionkey=nobody"))
    End Sub

    <Fact>
    Public Sub Logout_AnswersWithTheLinkServersJson_AndTheUserGoesOffline()
        Dim carol = SignIn("carol")("AccessToken")
        Dim erin = SignIn("erin")("AccessToken")
        ' The page passes LSPro.Logout's JSON through unchanged; it is true because the token had
        ' a session.
        Assert.Equal("{""LoggedOut"":true}", Send("type=10&sessionkey=" & erin))
        Assert.Contains("erin", Keys(Send("type=101&sessionkey=" & carol)))
    End Sub

    <Fact>
    Public Sub ChatAndInvites_SendOneMessage_AndAnswerAnEmptyObject()
        Dim bob = SignIn("bob")("AccessToken")
        Assert.Equal("{}", Send("type=0&sessionkey=" & bob & "&touser=alice&message=hello"))
        ' For GroupUserAdd the message parameter becomes the text and groupchatkey the gckey.
        Assert.Equal({"mode=GroupUserAdd from=bob to=alice text=join gckey=G7 subject="},
                     Sent("type=3&sessionkey=" & bob & "&touser=alice&message=join&groupchatkey=G7"))
        Assert.Equal({"mode=Chat from=bob to=carol text=hi gckey= subject="}, Sent("type=0&sessionkey=" & bob & "&touser=carol&message=hi"))
    End Sub

    <Fact>
    Public Sub GroupChatInvite_SkipsEntriesThatLackAPart()
        Dim bob = SignIn("bob")("AccessToken")
        ' users is split on | and each entry on ~ into key and display name; carol~ (no name),
        ' ~Dave (no key) and dave (no ~) are dropped, and the name becomes the invite text. The
        ' key comes from gckey here, not groupchatkey.
        Assert.Equal({"mode=GroupChatInvite from=bob to=alice text=Alice gckey=G1 subject=",
                      "mode=GroupChatInvite from=bob to=erin text=Erin gckey=G1 subject="},
                     Sent("type=104&sessionkey=" & bob & "&gckey=G1&users=alice~Alice|carol~|~Dave|dave|erin~Erin"))
    End Sub

    <Fact>
    Public Sub GroupChatMessage_GoesToEachCommaSeparatedUser()
        Dim bob = SignIn("bob")("AccessToken")
        ' users is split on commas, skipping the empty entry between the two commas; the + in
        ' message decodes to a space.
        Assert.Equal({"mode=GroupChat from=bob to=alice text=hi all gckey=G2 subject=",
                      "mode=GroupChat from=bob to=carol text=hi all gckey=G2 subject="},
                     Sent("type=103&sessionkey=" & bob & "&gckey=G2&users=alice,,carol&message=hi+all"))
    End Sub

    <Fact>
    Public Sub GroupUserRemoval_SendsOneMessagePerRecipientAndRemovedUser()
        Dim bob = SignIn("bob")("AccessToken")
        ' Both lists are split on | with empties dropped, and one message goes out per recipient
        ' and removed user, recipient first: 2 recipients times 2 removed users gives 4 lines,
        ' alice's two before carol's.
        Assert.Equal({"mode=GroupUserRemove from=bob to=alice text=dave gckey=G3 subject=",
                      "mode=GroupUserRemove from=bob to=alice text=erin gckey=G3 subject=",
                      "mode=GroupUserRemove from=bob to=carol text=dave gckey=G3 subject=",
                      "mode=GroupUserRemove from=bob to=carol text=erin gckey=G3 subject="},
                     Sent("type=4&sessionkey=" & bob & "&gckey=G3&users=alice||carol|&removeusers=dave||erin"))
    End Sub

    <Fact>
    Public Sub StatusChanges_ShowInTheOnlineUsersList()
        Dim dave = SignIn("dave")("AccessToken")
        Dim erin = SignIn("erin")("AccessToken")
        ' Types 11 and 12 both read the status parameter; LSPro stores each on the shared session
        ' User and writes no message line.
        Send("type=11&sessionkey=" & dave & "&status=Busy")
        Send("type=12&sessionkey=" & dave & "&status=At+lunch")
        ' Single holds because dave is the only other session erin can see.
        Dim seen = New JavaScriptSerializer().Deserialize(Of List(Of Dictionary(Of String, Object)))(Send("type=102&sessionkey=" & erin)).Single()
        Assert.Equal("Busy", seen("UserStatus"))
        Assert.Equal("At lunch", seen("PersonalStatus"))
    End Sub

    <Fact>
    Public Sub OfflineUsersGroup_TurnsAnnouncementAndMailOffline_ForThatRecipientAlone()
        Dim bob = SignIn("bob")("AccessToken")
        ' tousers is a comma list of key~group. A group of Offline Users turns Mail into
        ' OfflineMail and Announcement into OfflineAnnouncement for that entry alone, while erin,
        ' with no group or with Support, keeps the online mode. The body comes from m, the subject
        ' from subject.
        Assert.Equal({"mode=OfflineMail from=bob to=dave text=body gckey= subject=Hello",
                      "mode=Mail from=bob to=erin text=body gckey= subject=Hello"},
                     Sent("type=6&sessionkey=" & bob & "&tousers=dave~Offline+Users,erin&m=body&subject=Hello"))
        Assert.Equal({"mode=OfflineAnnouncement from=bob to=dave text=news gckey= subject=",
                      "mode=Announcement from=bob to=erin text=news gckey= subject="},
                     Sent("type=5&sessionkey=" & bob & "&tousers=dave~Offline+Users,erin~Support&m=news"))
        Assert.Equal({"mode=OfflineMessage from=bob to=dave text=later gckey= subject="},
                     Sent("type=9&sessionkey=" & bob & "&tousers=dave~Offline+Users&m=later"))
    End Sub

    <Fact>
    Public Sub Buzz_GoesToTheUser_AndNoOperationSendsNothing()
        Dim bob = SignIn("bob")("AccessToken")
        ' Buzz goes out with empty text; without touser nothing is written, and NoOperation writes
        ' nothing either.
        Assert.Equal({"mode=Buzz from=bob to=alice text= gckey= subject="}, Sent("type=15&sessionkey=" & bob & "&touser=alice"))
        Assert.Empty(Sent("type=15&sessionkey=" & bob))
        Assert.Empty(Sent("type=16&sessionkey=" & bob))
    End Sub

    <Fact>
    Public Sub ProfileImage_IsThePhotoAsJpeg_ElseTheGifOfTheGender()
        Dim token = SignIn("bob")("AccessToken")
        ' The image request names its token AccessToken rather than sessionkey.
        Dim picture = Function(query As String) Request("SendMessage.aspx?type=105" & query)
        ' Bytes 6 and 7 of a GIF hold its logical screen width, little-endian, which ToUInt16
        ' reads as such on a little-endian host.
        Dim width = Function(query As String) BitConverter.ToUInt16(picture(query).Content.ReadAsByteArrayAsync().Result, 6)

        Dim photo = picture("&AccessToken=" & token & "&userkey=alice")
        Assert.Equal("image/jpeg", photo.Content.Headers.ContentType.MediaType)
        ' FF D8 is the JPEG start-of-image marker.
        Assert.Equal({&HFF, &HD8}, photo.Content.ReadAsByteArrayAsync().Result.Take(2).Select(Function(b) CInt(b)))
        ' carol gets a GIF 40 pixels wide, while dave, an unknown key and a request with neither
        ' token nor key all get a 48-wide one.
        Assert.Equal("image/gif", picture("&AccessToken=" & token & "&userkey=carol").Content.Headers.ContentType.MediaType)
        Assert.Equal(40, width("&AccessToken=" & token & "&userkey=carol"))
        Assert.Equal(48, width("&AccessToken=" & token & "&userkey=dave"))
        Assert.Equal(48, width("&AccessToken=" & token & "&userkey=nobody"))
        Assert.Equal(48, width(""))
    End Sub

    <Fact>
    Public Sub NoTypeOrAnUnhandledType_GivesAnEmptyResponse()
        Dim bob = SignIn("bob")("AccessToken")
        ' Without type the body is empty, not even {}.
        Assert.Equal("", Text(Request("SendMessage.aspx")))
        ' 7, 8, 13 and 14 are OfflineAnnouncement, OfflineMail, ChangeGroup and ChangeName; even
        ' with every parameter given they write nothing and answer an empty body, where chat
        ' answers {}.
        For Each type In {7, 8, 13, 14}
            Assert.Empty(Sent("type=" & type & "&sessionkey=" & bob & "&touser=alice&tousers=alice&m=x&message=x"))
            Assert.Equal("", Send("type=" & type & "&sessionkey=" & bob))
        Next
    End Sub
End Class
