' Stand-in for Firebase, which can't be had here: serves on 127.0.0.1 the REST interfaces that the
' program calls. Sign-in is plain: it knows the one account it is started with. The Realtime Database
' is a small working replacement kept in memory: GET, PUT, POST and DELETE on <path>.json with a valid
' auth id token, and the streaming listen (text/event-stream put events).
' Usage: Firebase.exe <prefix such as http://127.0.0.1:9000/> <e-mail> <password>
Imports System.IO
Imports System.Net
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' Only the account given on the command line can sign in, and it always gets the uid "uid-1";
''' Firebase Authentication checks its own user store and gives each user a distinct uid.
''' </summary>
Public Module FirebaseStandIn
    Private ReadOnly root As New JObject
    Private ReadOnly idTokens As New HashSet(Of String)
    Private ReadOnly refreshTokens As New HashSet(Of String)
    Private ReadOnly listeners As New List(Of Tuple(Of String, StreamWriter))
    Private pushCount As Long

    Public Sub Main(args As String())
        Dim server As New HttpListener
        server.Prefixes.Add(args(0))
        server.Start()
        Do
            Dim context = server.GetContext()
            Call New Thread(Sub() Serve(context, args(1), args(2))).Start()
        Loop
    End Sub

    Private Sub Serve(context As HttpListenerContext, email As String, password As String)
        Dim request = context.Request
        Dim body As String = New StreamReader(request.InputStream).ReadToEnd()
        Dim path As String = request.Url.AbsolutePath
        Dim reply As JToken
        SyncLock root
            If path.EndsWith("accounts:signInWithPassword") Then
                Dim login = JObject.Parse(body)
                reply = If(CStr(login("email")) = email AndAlso CStr(login("password")) = password,
                    New JObject From {{"idToken", NewToken(idTokens)}, {"localId", "uid-1"}, {"refreshToken", NewToken(refreshTokens)}, {"expiresIn", "3600"}},
                    ErrorReply(context, 400, "INVALID_LOGIN_CREDENTIALS"))
            ElseIf path.EndsWith("/token") Then
                Dim refreshToken As String = body.Split("&"c).Where(Function(pair) pair.StartsWith("refresh_token=")).Select(Function(pair) Uri.UnescapeDataString(pair.Substring(14))).FirstOrDefault()
                reply = If(refreshTokens.Contains(refreshToken),
                    New JObject From {{"id_token", NewToken(idTokens)}, {"user_id", "uid-1"}, {"refresh_token", refreshToken}, {"expires_in", "3600"}},
                    ErrorReply(context, 400, "INVALID_REFRESH_TOKEN"))
            ElseIf Not path.EndsWith(".json") OrElse Not idTokens.Contains(request.QueryString("auth")) Then
                reply = ErrorReply(context, 401, "Permission denied")
            Else
                Dim keys As String() = path.Substring(0, path.Length - 5).Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
                If request.AcceptTypes IsNot Nothing AndAlso request.AcceptTypes.Contains("text/event-stream") Then
                    context.Response.ContentType = "text/event-stream"
                    context.Response.SendChunked = True
                    Dim listener = Tuple.Create("/" & String.Join("/", keys), New StreamWriter(context.Response.OutputStream))
                    listeners.Add(listener)
                    Console.WriteLine("listen " & listener.Item1)
                    Send(listener, "/", Find(keys))
                    Return
                End If
                Select Case request.HttpMethod
                    Case "PUT" : reply = Store(keys, JToken.Parse(body))
                    Case "POST"
                        pushCount += 1
                        ' Push names here are "-" followed by a 19-digit counter, unlike Firebase
                        ' push ids, which are built from the time and random characters.
                        Dim name As String = "-" & pushCount.ToString("D19")
                        Store(keys.Concat({name}).ToArray(), JToken.Parse(body))
                        reply = New JObject From {{"name", name}}
                    Case "DELETE" : reply = Store(keys, JValue.CreateNull())
                    Case Else : reply = If(Find(keys), JValue.CreateNull())
                End Select
            End If
        End SyncLock
        context.Response.ContentType = "application/json"
        context.Response.Close(Text.Encoding.UTF8.GetBytes(reply.ToString(Newtonsoft.Json.Formatting.None)), False)
    End Sub

    ''' <summary>
    ''' Tokens here are random hex strings that never expire, although the replies state 3600
    ''' seconds; Firebase issues signed ID tokens and rejects them once they expire.
    ''' </summary>
    Private Function NewToken(issued As HashSet(Of String)) As String
        Dim token As String = Guid.NewGuid().ToString("N")
        issued.Add(token)
        Return token
    End Function

    Private Function ErrorReply(context As HttpListenerContext, status As Integer, message As String) As JToken
        context.Response.StatusCode = status
        Return New JObject From {{"error", New JObject From {{"code", status}, {"message", message}}}}
    End Function

    Private Function Find(keys As String()) As JToken
        Dim node As JToken = root
        For Each key In keys
            node = If(TryCast(node, JObject)?(key), Nothing)
        Next
        Return node
    End Function

    ''' <summary>Sets the value at the keys (Null removes it) and sends it to the listeners above or below.</summary>
    Private Function Store(keys As String(), value As JToken) As JToken
        Dim parent As JObject = root
        For Each key In keys.Take(keys.Length - 1)
            If TryCast(parent(key), JObject) Is Nothing Then parent(key) = New JObject
            parent = parent(key)
        Next
        If keys.Length = 0 Then
            root.RemoveAll()
            If value.Type = JTokenType.Object Then root.Merge(value)
        ElseIf value.Type = JTokenType.Null Then
            parent.Remove(keys.Last())
        Else
            parent(keys.Last()) = value
        End If
        Dim changed As String = "/" & String.Join("/", keys)
        For Each listener In listeners.ToArray()
            If (changed & "/").StartsWith(listener.Item1.TrimEnd("/"c) & "/") Then
                Send(listener, "/" & changed.Substring(listener.Item1.Length).TrimStart("/"c), value)
            ElseIf listener.Item1.StartsWith(changed.TrimEnd("/"c) & "/") Then
                Send(listener, "/", Find(listener.Item1.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)))
            End If
        Next
        Return value
    End Function

    Private Sub Send(listener As Tuple(Of String, StreamWriter), path As String, data As JToken)
        Try
            Dim message As New JObject From {{"path", path}, {"data", If(data, JValue.CreateNull())}}
            ' Only put events are sent here, while Firebase streams also send patch, keep-alive,
            ' cancel and auth_revoked events.
            listener.Item2.Write($"event: put{vbLf}data: {message.ToString(Newtonsoft.Json.Formatting.None)}{vbLf}{vbLf}")
            listener.Item2.Flush()
        Catch ex As Exception
            listeners.Remove(listener)
        End Try
    End Sub
End Module
