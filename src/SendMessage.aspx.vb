' Serves chat requests by reading the numeric "type" request value as an LS_MODE and dispatching
' to one handler per mode. Most handlers read the "sessionkey" and recipient fields from the
' request and forward one or more commands through OM.LSPro.SendMessage. The query handlers return
' JSON through WriteContent, which ends the response. LoadProfileImage streams a user photo
' through a per-request cache, or falls back to a gender-based default image. Recipient lists
' arrive as delimited strings, and empty entries are skipped before anything is sent.
Imports OM
Imports OM.LSPro
Imports System.Drawing
Imports System.Web.Script.Serialization
Public Class SendMessage
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Values up to 16 are message kinds passed on to OM.LSPro; values from 101 select actions that
    ''' this page answers itself.
    ''' </summary>
    Enum LS_MODE As UShort
        Chat = 0
        GroupChat = 1
        GroupChatInvite = 2
        GroupUserAdd = 3
        GroupUserRemove = 4
        Announcement = 5
        Mail = 6
        OfflineAnnouncement = 7
        OfflineMail = 8
        OfflineMessage = 9

        Logout = 10
        ChangeStatus = 11
        ChangePersonalStatus = 12
        ChangeGroup = 13
        ChangeName = 14
        Buzz = 15
        NoOperation = 16

        OfflineUsers = 101
        OnlineUsers = 102
        SendGCMessage = 103
        SendGCInvite = 104
        ProfileImage = 105
    End Enum
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If String.IsNullOrEmpty(Request("type")) Then Return
        Dim type As LS_MODE
        ' A non-numeric type raises a conversion exception here; a number with no matching Case
        ' falls through and the page writes nothing.
        type = CType(CType(Request("type"), UShort), LS_MODE)
        Select Case type

            Case LS_MODE.OnlineUsers
                GetOnlineUsers()
            Case LS_MODE.OfflineUsers
                GetOfflineUsers()
            Case LS_MODE.Logout
                Logout()
            ' These four modes share one request shape (touser, message, optional groupchatkey)
            ' and always get "{}" back.
            Case LS_MODE.GroupChat, LS_MODE.GroupUserAdd, LS_MODE.Chat, LS_MODE.GroupChatInvite
                SendInviteMessage(type)

            Case LS_MODE.SendGCInvite
                SendGCInvite()

            Case LS_MODE.SendGCMessage
                SendGCMessage()


            Case LS_MODE.GroupUserRemove
                SendGUserRemoveMessage()


            Case LS_MODE.ChangeStatus, LS_MODE.ChangePersonalStatus
                SendStatus(type)

            ' Each recipient may be switched to its offline variant inside SendMultipleUsers.
            Case LS_MODE.Announcement, LS_MODE.OfflineMessage, LS_MODE.Mail
                SendMultipleUsers(type)
            Case LS_MODE.Buzz
                SendBuzz(type)
            Case LS_MODE.NoOperation
                SendNoOperation()
            Case LS_MODE.ProfileImage
                LoadProfileImage()
        End Select

    End Sub
    ''' <summary>
    ''' Writes an image directly to the response: the user's stored photo when both AccessToken and
    ''' userkey are given and bytes come back, otherwise a default GIF from the page's images
    ''' folder.
    ''' </summary>
    Private Sub LoadProfileImage()
        Dim img As Image = Nothing
        Dim imgFormat = Imaging.ImageFormat.Jpeg
        Dim Loaded As Boolean
        Dim ContentType As String = "image/jpeg"
        If (Not String.IsNullOrEmpty(Request("AccessToken")) AndAlso Not String.IsNullOrEmpty(Request("userkey"))) Then
            Dim ImageBytes = GetUserPhoto(Request("AccessToken"), Request("userkey"))
            If ImageBytes IsNot Nothing Then
                img = Image.FromStream(New IO.MemoryStream(ImageBytes))
                Loaded = True
            End If
        End If
        If Not Loaded Then
            Dim imgUrl As String
            ' Reached with or without a token, so a missing user yields Nothing and the male
            ' default is chosen.
            Dim Usr = GetUser(Request("AccessToken"), Request("userkey"))
            imgUrl = "male_big.gif"
            If Usr IsNot Nothing AndAlso Usr.Gender = Gender.Female Then imgUrl = "female_big.gif"

            imgFormat = Imaging.ImageFormat.Gif
            ContentType = "image/gif"
            Dim imgPath = IO.Path.Combine(Server.MapPath("."), "images", imgUrl)
            img = Image.FromFile(imgPath)
        End If
        ' The Finally releases the image, whether it came from the stream or the file, even when
        ' Save fails.
        Try
            img.Save(Response.OutputStream, imgFormat)
            Response.ContentType = ContentType
        Finally
            img.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Sends the NoOperation command for the session with an empty payload and writes no response
    ''' body.
    ''' </summary>
    Private Sub SendNoOperation()
        Dim session As String = Convert.ToString(Request.Item("sessionkey"))
        OM.LSPro.SendMessage(session, OM.Commands.LS_MODE.NoOperation, String.Empty)
    End Sub
    ''' <summary>
    ''' The token length in the key keeps token and userkey boundaries distinct: token "a_b" with
    ''' user "c" gives "OMUser_3_a_b_c", while token "a" with user "b_c" gives "OMUser_1_a_b_c". A
    ''' null token is treated as empty, giving length 0.
    ''' </summary>
    Private Function GetUser(ByVal accessToken As String, ByVal userkey As String) As OM.User
        Dim token = If(accessToken, String.Empty)
        Dim cacheKey = String.Format("OMUser_{0}_{1}_{2}", token.Length, token, userkey)
        Dim cache As ICacheManager = New MemoryCacheManager
        ' The OM.LSPro lookup is passed as a deferred function rather than called here.
        Return cache.[Get](Of OM.User)(cacheKey, Function() OM.LSPro.GetUser(accessToken, userkey))
    End Function
    Private Function GetUserPhoto(ByVal accessToken As String, ByVal userkey As String) As Byte()
        Dim token = If(accessToken, String.Empty)
        ' Same key scheme as GetUser under a separate prefix, so user records and photos never
        ' share an entry.
        Dim cacheKey = String.Format("OMUserPhoto_{0}_{1}_{2}", token.Length, token, userkey)
        Dim cache As ICacheManager = New MemoryCacheManager
        Return cache.[Get](Of Byte())(cacheKey, Function() OM.LSPro.GetUserPhoto(accessToken, userkey))
    End Function
    ''' <summary>
    ''' Writes the bytes to FilePath and truncates any existing file; a null array returns at once,
    ''' and any IO exception is swallowed.
    ''' </summary>
    Public Sub ConvertBytesToImageFile(ByVal ImageData As Byte(), ByVal FilePath As String)
        If ImageData Is Nothing Then Return
        Try

            Using fs As New System.IO.FileStream(FilePath, System.IO.FileMode.Create, IO.FileAccess.Write)

                Using bw = New System.IO.BinaryWriter(fs)
                    bw.Write(ImageData)
                    bw.Flush()
                End Using

            End Using
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The buzz is forwarded only when a target user is given.
    ''' </summary>
    Private Sub SendBuzz(type As OM.Commands.LS_MODE)
        Dim Target As String = Convert.ToString(Request.Item("touser"))
        Dim Session As String = Convert.ToString(Request.Item("sessionkey"))
        If Not String.IsNullOrEmpty(Target) Then
            OM.LSPro.SendMessage(Session, type, Target, String.Empty)
        End If
    End Sub
    ''' <summary>
    ''' "tousers" is comma-separated; each entry is either a plain name or "name~group". When the
    ''' group is "Offline Users", Announcement becomes OfflineAnnouncement and Mail becomes
    ''' OfflineMail, so "bob~Offline Users" under Mail sends OfflineMail to "bob".
    ''' </summary>
    Private Sub SendMultipleUsers(type As OM.Commands.LS_MODE)
        Dim Target As String = Convert.ToString(Request.Item("tousers")),
            Message As String = Convert.ToString(Request.Item("m")),
            Session As String = Convert.ToString(Request.Item("sessionkey")),
            Subject As String = Convert.ToString(Request.Item("subject"))
        If Not String.IsNullOrEmpty(Target) Then
            Dim targetlist As String() = Split(Target, ",")
            For Each user As String In targetlist
                Dim offline As Boolean
                Dim ur() As String
                ' Reset on every recipient so that one offline entry does not change the mode used
                ' for the entries after it.
                Dim userType As OM.Commands.LS_MODE = type

                If user.Contains("~") Then

                    ur = Split(user, "~")
                    ' Splitting a string that contains "~" always gives at least two parts, so
                    ' ur(1) exists.
                    If ur.Length >= 1 Then
                        user = ur(0)
                        offline = (ur(1) = "Offline Users")
                        If Not String.IsNullOrEmpty(ur(0)) Then

                            Select Case userType
                                Case LS_MODE.Announcement
                                    If offline Then
                                        userType = LS_MODE.OfflineAnnouncement
                                    End If
                                Case LS_MODE.Mail
                                    If offline Then
                                        userType = LS_MODE.OfflineMail
                                    End If
                                Case Else

                            End Select
                        End If
                    End If
                End If
                ' A subject selects the longer overload, which passes an empty group key.
                If String.IsNullOrEmpty(Subject) Then
                    OM.LSPro.SendMessage(Session, userType, user, Message)
                Else
                    OM.LSPro.SendMessage(Session, userType, user, Message, String.Empty, Subject)
                End If

            Next
        End If
    End Sub
    ''' <summary>
    ''' ChangeStatus and ChangePersonalStatus both forward the raw "status" text for the session.
    ''' </summary>
    Private Sub SendStatus(type As LS_MODE)
        Dim Session As String = Convert.ToString(Request.Item("sessionkey")), Status As String = Convert.ToString(Request.Item("status"))
        OM.LSPro.SendMessage(Session, type, Status)
    End Sub
    ''' <summary>
    ''' Both lists are pipe-separated, and one message goes out per (recipient, removed user) pair:
    ''' 2 recipients and 3 removed users give 6 messages.
    ''' </summary>
    Private Sub SendGUserRemoveMessage()
        Dim UserList As String = Convert.ToString(Request.Item("users"))
        Dim Target() As String = Split(UserList, "|")
        Dim Session As String = Convert.ToString(Request.Item("sessionkey"))
        Dim Key As String = Convert.ToString(Request.Item("gckey"))
        Dim removedUsers() As String = Split(Convert.ToString(Request.Item("removeusers")), "|")
        For Each user As String In Target
            ' A missing or trailing-pipe list splits into empty entries, which are skipped here
            ' and in the inner loop.
            If Not String.IsNullOrEmpty(user) Then

                For Each removedUser As String In removedUsers
                    If Not String.IsNullOrEmpty(removedUser) Then
                        OM.LSPro.SendMessage(Session, OM.Commands.LS_MODE.GroupUserRemove, user, removedUser, Key, "")
                    End If
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Unlike the invite and remove handlers, this recipient list is comma-separated.
    ''' </summary>
    Private Sub SendGCMessage()
        Dim UserList As String = Convert.ToString(Request.Item("users"))
        Dim Message As String = Convert.ToString(Request.Item("message"))
        Dim Target() As String = Split(UserList, ",")
        Dim Session As String = Convert.ToString(Request.Item("sessionkey"))
        Dim Key As String = Convert.ToString(Request.Item("gckey"))
        For Each user As String In Target
            If Not String.IsNullOrEmpty(user) Then
                OM.LSPro.SendMessage(Session, OM.Commands.LS_MODE.GroupChat, user, Message, Key, "")
            End If
        Next
    End Sub
    ''' <summary>
    ''' Each pipe-separated entry must be "target~text" with both parts non-empty; parts after the
    ''' second "~" are ignored.
    ''' </summary>
    Private Sub SendGCInvite()
        Dim UserList As String = Convert.ToString(Request.Item("users"))
        Dim Key As String = Convert.ToString(Request.Item("gckey"))
        Dim Session As String = Convert.ToString(Request.Item("sessionkey"))
        Dim Target() As String = Split(UserList, "|")
        Dim uname() As String
        For Each user As String In Target
            uname = Split(user, "~")
            ' AndAlso guards the index, so both uname(0) and uname(1) exist before either is
            ' tested.
            If uname.Length > 1 AndAlso (Not String.IsNullOrEmpty(uname(0)) And Not String.IsNullOrEmpty(uname(1))) Then
                OM.LSPro.SendMessage(Session, OM.Commands.LS_MODE.GroupChatInvite, uname(0), uname(1), Key, "")
            End If
        Next
    End Sub
    Private Sub Logout()
        ' Writes the result of OM.LSPro.Logout to the response as-is, labelled as JSON.
        WriteContent(OM.LSPro.Logout(Request.Item("sessionkey")))
    End Sub
    Private Sub GetOnlineUsers()
        ' A Nothing result is written as "{}" by JsonSerialize.
        WriteContent(JsonSerialize(OM.LSPro.GetOnlineUsers(Request.Item("sessionkey"))))
    End Sub
    Private Sub GetOfflineUsers()
        WriteContent(JsonSerialize(OM.LSPro.GetOfflineUsers(Request.Item("sessionkey"))))
    End Sub
    Private Sub SendInviteMessage(type As LS_MODE)
        Dim gck = Request.Item("groupchatkey")
        ' A missing group chat key is sent as an empty string.
        If gck Is Nothing Then gck = String.Empty
        OM.LSPro.SendMessage(Request.Item("sessionkey"), type, Request.Item("touser"), Request.Item("message"), gck, "")
        WriteContent("{}")
    End Sub
    ''' <summary>
    ''' Response.End stops page processing, so a call to this must be the last step of a handler.
    ''' </summary>
    Private Sub WriteContent(content As String)
        Response.ContentType = "application/json"
        Response.Write(content)
        Response.End()
    End Sub
    Private Function JsonSerialize(content As Object) As String
        ' Nothing becomes "{}" rather than "null", so clients always receive an object.
        If content Is Nothing Then Return "{}"
        Dim jsonSerializer As JavaScriptSerializer
        jsonSerializer = New JavaScriptSerializer()
        Return jsonSerializer.Serialize(content)
    End Function
End Class
