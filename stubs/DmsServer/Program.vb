' Stand-in for the document management (DMS) server: the REST calls that the manager and the
' service make, served by HttpListener on 127.0.0.1:<port>, its state loaded from a JSON data file
' (customer_id, logins: {user: password}, libraries: {id: {users: [...], groups: [... with members]}})
' and kept in memory while it runs.
' Usage: mono DmsServer.exe <port> <data file>
Imports System.IO
Imports System.Net
Imports System.Web.Script.Serialization

Module Program
    Private ReadOnly json As New JavaScriptSerializer
    Private data As Dictionary(Of String, Object)
    Private ReadOnly tokens As New HashSet(Of String)

    Sub Main(ByVal args As String())
        data = json.DeserializeObject(File.ReadAllText(args(1)))
        For Each library As KeyValuePair(Of String, Object) In CType(data("libraries"), Dictionary(Of String, Object))
            library.Value("users") = CType(library.Value("users"), Object()).Select(Function(u) NewUser(library.Key, u)).ToArray
            library.Value("groups") = CType(library.Value("groups"), Object()).Select(Function(g, i) NewGroup(i + 1, g)).ToArray
        Next
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("DMS stand-in listening on http://127.0.0.1:" & args(0))
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim status As Integer = 200
            Dim answer As Object
            Try
                answer = Handle(context.Request, status)
            Catch ex As Exception
                status = If(TypeOf ex Is KeyNotFoundException OrElse TypeOf ex Is IndexOutOfRangeException, 404, 400)
                answer = New Dictionary(Of String, Object) From {{"error", ex.Message}}
            End Try
            Dim body As Byte() = Text.Encoding.UTF8.GetBytes(json.Serialize(answer))
            context.Response.StatusCode = status
            context.Response.ContentType = "application/json"
            context.Response.ContentLength64 = body.Length
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function Handle(ByVal request As HttpListenerRequest, ByRef status As Integer) As Object
        Dim method As String = request.HttpMethod.ToUpperInvariant
        Dim path As String() = Array.ConvertAll(request.Url.AbsolutePath.Trim("/"c).Split("/"c), AddressOf Uri.UnescapeDataString)
        Dim body As String = New StreamReader(request.InputStream).ReadToEnd
        If method = "POST" AndAlso String.Join("/", path) = "auth/oauth2/token" Then
            Dim form As Specialized.NameValueCollection = Web.HttpUtility.ParseQueryString(body)
            Dim logins As Dictionary(Of String, Object) = data("logins")
            If form("grant_type") = "password" AndAlso form("username") IsNot Nothing AndAlso logins.ContainsKey(form("username")) AndAlso CStr(logins(form("username"))) = form("password") Then
                Dim token As String = Guid.NewGuid.ToString("N")
                tokens.Add(token)
                Return New Dictionary(Of String, Object) From {{"access_token", token}}
            End If
            status = 401
            Return New Dictionary(Of String, Object) From {{"error", "invalid_grant"}}
        End If
        If request.Headers("X-Auth-Token") Is Nothing OrElse Not tokens.Contains(request.Headers("X-Auth-Token")) Then
            status = 401
            Return New Dictionary(Of String, Object) From {{"error", "unauthorized"}}
        End If
        If method = "GET" AndAlso String.Join("/", path) = "api" Then
            Return Wrap(New Dictionary(Of String, Object) From {{"user", New Dictionary(Of String, Object) From {{"customer_id", data("customer_id")}}}})
        End If
        ' /work/api/v2/customers/<customer id>/libraries[/<lib>/(users|groups)[/<id>[/members]]]
        If path.Length < 6 OrElse String.Join("/", path, 0, 4) <> "work/api/v2/customers" OrElse path(4) <> CStr(data("customer_id")) OrElse path(5) <> "libraries" Then
            Throw New KeyNotFoundException(request.Url.AbsolutePath)
        End If
        Dim libraries As Dictionary(Of String, Object) = data("libraries")
        If path.Length = 6 Then
            Return Wrap(libraries.Keys.Select(Function(id) New Dictionary(Of String, Object) From {{"id", id}}).ToList)
        End If
        Dim library As Dictionary(Of String, Object) = libraries(path(6))
        Dim users As Object() = library("users")
        Dim groups As Object() = library("groups")
        Dim posted As Dictionary(Of String, Object) = If(body = "", Nothing, json.DeserializeObject(body))
        Select Case String.Join(" ", method, path.Length, path(7))
            Case "GET 8 users"
                Dim alias_ As String = request.QueryString("alias")
                If alias_ IsNot Nothing Then Return Wrap(Search(users, alias_))
                If request.QueryString("allow_logon") = "true" AndAlso request.QueryString("nos") = "nt_ads" Then
                    Return Wrap(users.Where(Function(u) CBool(u("allow_logon")) AndAlso CInt(u("user_nos")) = 6).ToList)
                End If
                Return Wrap(users)
            Case "POST 8 users"
                Dim user As Dictionary(Of String, Object) = NewUser(path(6), posted)
                library("users") = users.Concat({user}).ToArray
                Return Wrap(user)
            Case "PATCH 9 users"
                Dim user As Dictionary(Of String, Object) = Find(users, path(8))
                Merge(user, posted)
                Return Wrap(user)
            Case "GET 8 groups"
                Return Wrap(Search(groups, If(request.QueryString("alias"), "")).Select(AddressOf GroupFields).ToList)
            Case "POST 8 groups"
                Dim group As Dictionary(Of String, Object) = NewGroup(groups.Count + 1, posted)
                library("groups") = groups.Concat({group}).ToArray
                Return Wrap(GroupFields(group))
            Case "PUT 9 groups"
                Dim group As Dictionary(Of String, Object) = Find(groups, path(8))
                Merge(group, posted)
                Return Wrap(GroupFields(group))
            Case "GET 10 groups", "PUT 10 groups"
                Dim group As Dictionary(Of String, Object) = Find(groups, path(8))
                Dim members As List(Of Object) = CType(group("members"), Object()).ToList
                If method = "PUT" Then
                    For Each id As Object In posted("data")
                        members.RemoveAll(Function(m) CStr(m).Equals(CStr(id), StringComparison.OrdinalIgnoreCase))
                        If CStr(posted("action")) = "add" Then members.Add(id)
                    Next
                    group("members") = members.ToArray
                End If
                Dim answer As Dictionary(Of String, Object) = Wrap(members.Select(Function(m) MemberFields(users, CStr(m))).ToList)
                answer("total_count") = members.Count
                Return answer
        End Select
        Throw New KeyNotFoundException(request.Url.AbsolutePath)
    End Function

    Private Function NewUser(ByVal library As String, ByVal fields As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Dim user As New Dictionary(Of String, Object) From {{"database", library}, {"user_domain", ""}, {"full_name", ""}, {"email", ""}, {"allow_logon", True}, {"is_external", False}, {"user_nos", 0}}
        Merge(user, fields)
        Return user
    End Function

    Private Function NewGroup(ByVal number As Integer, ByVal fields As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Dim group As New Dictionary(Of String, Object) From {{"full_name", ""}, {"group_number", number}, {"enabled", True}, {"group_nos", 6}, {"is_external", False}, {"members", New Object() {}}}
        Merge(group, fields)
        Return group
    End Function

    Private Function Wrap(ByVal value As Object) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {{"data", value}}
    End Function

    ' The alias search: every item whose ID begins with the text, in any case.
    Private Function Search(ByVal items As Object(), ByVal text As String) As List(Of Dictionary(Of String, Object))
        Return items.Cast(Of Dictionary(Of String, Object)).Where(Function(item) CStr(item("id")).StartsWith(text, StringComparison.OrdinalIgnoreCase)).ToList
    End Function

    Private Function FindAll(ByVal items As Object(), ByVal id As String) As List(Of Dictionary(Of String, Object))
        Return items.Cast(Of Dictionary(Of String, Object)).Where(Function(item) CStr(item("id")).Equals(id, StringComparison.OrdinalIgnoreCase)).ToList
    End Function

    Private Function Find(ByVal items As Object(), ByVal id As String) As Dictionary(Of String, Object)
        Dim found As List(Of Dictionary(Of String, Object)) = FindAll(items, id)
        If found.Count = 0 Then Throw New KeyNotFoundException(id)
        Return found(0)
    End Function

    Private Sub Merge(ByVal target As Dictionary(Of String, Object), ByVal fields As Dictionary(Of String, Object))
        For Each field As KeyValuePair(Of String, Object) In fields
            target(field.Key) = field.Value
        Next
    End Sub

    Private Function GroupFields(ByVal group As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Return group.Where(Function(field) field.Key <> "members").ToDictionary(Function(field) field.Key, Function(field) field.Value)
    End Function

    Private Function MemberFields(ByVal users As Object(), ByVal id As String) As Dictionary(Of String, Object)
        Dim user As Dictionary(Of String, Object) = FindAll(users, id).FirstOrDefault
        Return New Dictionary(Of String, Object) From {{"id", id}, {"is_external", user IsNot Nothing AndAlso CBool(user("is_external"))}}
    End Function
End Module
