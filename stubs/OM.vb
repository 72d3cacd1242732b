' Stand-in for the OM messenger client library and its link server, which can't be had. It keeps
' its sessions in memory and reads its users from the directory file that the environment
' variable OM_USER_DIRECTORY names (README.md). Messages it delivers are written to the console.

Namespace OM.Commands
    Public Enum LS_MODE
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
    End Enum
End Namespace

Namespace OM
    Public Enum Gender
        Male
        Female
    End Enum

    Public Enum LoginStatus
        Succeeded
        Failed
    End Enum

    Public Class User
        Public Property UserKey As String
        Public Property DisplayName As String
        Public Property GroupName As String
        Public Property Gender As Gender
        Public Property UserStatus As String
        Public Property PersonalStatus As String
        Friend Password As String
        Friend PhotoPath As String

        Friend Function Copy() As User
            Return DirectCast(MemberwiseClone(), User)
        End Function
    End Class

    Public Class Group
        Public Property GroupName As String
    End Class

    Public Class LoginResult
        Public Property Status As LoginStatus
        Public Property AccessToken As String
        Public Property UserKey As String
        Public Property DisplayName As String
        Public Property GroupName As String
        Public Property Gender As Gender
    End Class

    Public Class LSPro
        ' Access token -> the signed-in user; a user's sessions share one User, which holds the status.
        Private Shared ReadOnly Sessions As New Dictionary(Of String, User)

        ' Lines of "key,password,display name,group,gender,photo file" after a header line;
        ' Nothing when the directory can't be read.
        Private Shared Function ReadDirectory() As List(Of User)
            Dim path = Environment.GetEnvironmentVariable("OM_USER_DIRECTORY")
            If String.IsNullOrEmpty(path) OrElse Not IO.File.Exists(path) Then Return Nothing
            Dim folder = IO.Path.GetDirectoryName(IO.Path.GetFullPath(path))
            Dim users As New List(Of User)
            For Each line In IO.File.ReadAllLines(path).Skip(1).Where(Function(l) l.Trim() <> "")
                Dim f = line.Split(","c)
                users.Add(New User With {.UserKey = f(0), .Password = f(1), .DisplayName = f(2), .GroupName = f(3),
                    .Gender = CType([Enum].Parse(GetType(Gender), f(4), True), Gender),
                    .PhotoPath = If(f.Length > 5 AndAlso f(5) <> "", IO.Path.Combine(folder, f(5)), Nothing)})
            Next
            Return users
        End Function

        Private Shared Function SessionUser(accessToken As String) As User
            Dim u As User = Nothing
            SyncLock Sessions
                If accessToken IsNot Nothing Then Sessions.TryGetValue(accessToken, u)
            End SyncLock
            Return u
        End Function

        Public Shared Function Login(username As String, password As String) As LoginResult
            Dim users = ReadDirectory()
            If users Is Nothing Then Return Nothing
            Dim u = users.FirstOrDefault(Function(x) x.UserKey = username AndAlso x.Password = password)
            If u Is Nothing Then Return New LoginResult With {.Status = LoginStatus.Failed}
            Dim token = Guid.NewGuid().ToString("N")
            SyncLock Sessions
                Sessions(token) = If(Sessions.Values.FirstOrDefault(Function(s) s.UserKey = u.UserKey), u)
            End SyncLock
            Return New LoginResult With {.Status = LoginStatus.Succeeded, .AccessToken = token, .UserKey = u.UserKey,
                .DisplayName = u.DisplayName, .GroupName = u.GroupName, .Gender = u.Gender}
        End Function

        Public Shared Function Logout(accessToken As String) As String
            Dim ended As Boolean
            SyncLock Sessions
                ended = accessToken IsNot Nothing AndAlso Sessions.Remove(accessToken)
            End SyncLock
            Return String.Format("{{""LoggedOut"":{0}}}", If(ended, "true", "false"))
        End Function

        Public Shared Function GetOnlineUsers(accessToken As String) As User()
            Dim self = SessionUser(accessToken)
            If self Is Nothing Then Return Nothing
            SyncLock Sessions
                Return Sessions.Values.Distinct().Where(Function(u) u.UserKey <> self.UserKey).Select(Function(u) u.Copy()).ToArray()
            End SyncLock
        End Function

        Public Shared Function GetOfflineUsers(accessToken As String) As User()
            Dim users = ReadDirectory()
            If SessionUser(accessToken) Is Nothing OrElse users Is Nothing Then Return Nothing
            SyncLock Sessions
                Return users.Where(Function(u) Not Sessions.Values.Any(Function(s) s.UserKey = u.UserKey)).ToArray()
            End SyncLock
        End Function

        Public Shared Function GetUser(accessToken As String, userkey As String) As User
            Dim users = ReadDirectory()
            If SessionUser(accessToken) Is Nothing OrElse users Is Nothing Then Return Nothing
            Return users.FirstOrDefault(Function(u) u.UserKey = userkey)
        End Function

        Public Shared Function GetUserPhoto(accessToken As String, userkey As String) As Byte()
            Dim u = GetUser(accessToken, userkey)
            If u Is Nothing OrElse u.PhotoPath Is Nothing OrElse Not IO.File.Exists(u.PhotoPath) Then Return Nothing
            Return IO.File.ReadAllBytes(u.PhotoPath)
        End Function

        Public Shared Sub SendMessage(accessToken As String, mode As Commands.LS_MODE, text As String)
            SendMessage(accessToken, mode, String.Empty, text, String.Empty, String.Empty)
        End Sub

        Public Shared Sub SendMessage(accessToken As String, mode As Commands.LS_MODE, touser As String, text As String)
            SendMessage(accessToken, mode, touser, text, String.Empty, String.Empty)
        End Sub

        Public Shared Sub SendMessage(accessToken As String, mode As Commands.LS_MODE, touser As String, text As String, groupchatkey As String, subject As String)
            Dim sender = SessionUser(accessToken)
            If sender Is Nothing Then Return
            Select Case mode
                Case Commands.LS_MODE.ChangeStatus
                    sender.UserStatus = text
                Case Commands.LS_MODE.ChangePersonalStatus
                    sender.PersonalStatus = text
                Case Commands.LS_MODE.NoOperation
                Case Else
                    Console.WriteLine("OM message: mode={0} from={1} to={2} text={3} gckey={4} subject={5}",
                                      mode, sender.UserKey, touser, text, groupchatkey, subject)
                    Console.Out.Flush()
            End Select
        End Sub
    End Class
End Namespace
