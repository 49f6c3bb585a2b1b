Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Firebase over its REST interfaces, at the URLs of the appSettings: password sign-in, token
''' refresh, and the Realtime Database node of one id, listened to with the streaming listen.
''' </summary>
Public Module FirebaseAuth
    Public Class DataEventArgs
        Inherits EventArgs
        Public Property DecryptedData As String
    End Class

    Public Event DataAdded(sender As Object, e As DataEventArgs)

    Private ReadOnly gate As New Object
    Private listenRequest As HttpWebRequest
    Private nodeUrl As String
    Private listenedId As String
    Private delivered As New HashSet(Of String)

    Private Function PostForJson(settingName As String, contentType As String, body As String) As JObject
        Using client As New WebClient()
            client.Headers(HttpRequestHeader.ContentType) = contentType
            Dim url As String = ConfigurationManager.AppSettings(settingName) & "?key=" & ConfigurationManager.AppSettings("FirebaseApiKey")
            Return JObject.Parse(client.UploadString(url, body))
        End Using
    End Function

    ''' <summary>Password sign-in: (idToken, uid, refreshToken), or Nothing values on failure.</summary>
    Public Function GetIdTokenAndUid(email As String, password As String) As Tuple(Of String, String, String)
        Try
            Dim result = PostForJson("FirebaseSignInUrl", "application/json",
                                     JsonConvert.SerializeObject(New With {email, password, .returnSecureToken = True}))
            Return Tuple.Create(CStr(result("idToken")), CStr(result("localId")), CStr(result("refreshToken")))
        Catch ex As WebException
            Debug.WriteLine($"Sign-in failed: {ex.Message}")
            Return Tuple.Create(Of String, String, String)(Nothing, Nothing, Nothing)
        End Try
    End Function

    ''' <summary>Token refresh: (idToken, uid), or Nothing values on failure.</summary>
    Public Async Function RefreshIdToken(refreshToken As String) As Task(Of Tuple(Of String, String))
        Try
            Dim result = Await Task.Run(Function() PostForJson("FirebaseTokenUrl", "application/x-www-form-urlencoded",
                                                               "grant_type=refresh_token&refresh_token=" & Uri.EscapeDataString(refreshToken)))
            Return Tuple.Create(CStr(result("id_token")), CStr(result("user_id")))
        Catch ex As WebException
            Debug.WriteLine($"Token refresh failed: {ex.Message}")
            Return Tuple.Create(Of String, String)(Nothing, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Listens to the node of the id until StopListening or the next ListenToChanges, and raises
    ''' DataAdded once for each text item that arrives there, decrypted with the configured key.
    ''' </summary>
    Public Sub ListenToChanges(idToken As String, id As String)
        Dim url As String = $"{ConfigurationManager.AppSettings("FirebaseDatabaseUrl")}/{id}.json?auth={idToken}"
        Dim request = CType(WebRequest.Create(url), HttpWebRequest)
        request.Accept = "text/event-stream"
        request.Timeout = Threading.Timeout.Infinite
        request.ReadWriteTimeout = Threading.Timeout.Infinite
        SyncLock gate
            StopListening()
            If id <> listenedId Then delivered = New HashSet(Of String)
            listenRequest = request
            nodeUrl = url
            listenedId = id
        End SyncLock
        Try
            Using reader As New StreamReader(request.GetResponse().GetResponseStream())
                Dim eventName As String = ""
                Dim line As String = reader.ReadLine()
                Do While line IsNot Nothing AndAlso request Is listenRequest
                    If line.StartsWith("event:") Then eventName = line.Substring(6).Trim()
                    If line.StartsWith("data:") AndAlso (eventName = "put" OrElse eventName = "patch") Then
                        Dim message = JObject.Parse(line.Substring(5))
                        RaiseForNewItems(CStr(message("path")).TrimEnd("/"c), message("data"), request)
                    End If
                    line = reader.ReadLine()
                Loop
            End Using
        Catch ex As Exception
            If request Is listenRequest Then Debug.WriteLine($"Listening failed: {ex.Message}")
        End Try
    End Sub

    Private Sub RaiseForNewItems(path As String, data As JToken, request As HttpWebRequest)
        If data.Type = JTokenType.Object Then
            For Each child As JProperty In data.Children()
                RaiseForNewItems(path & "/" & child.Name, child.Value, request)
            Next
        ElseIf data.Type = JTokenType.String AndAlso request Is listenRequest AndAlso delivered.Add(path) Then
            Dim decrypted As String = New encryption().DecryptAES256(CStr(data), ConfigurationManager.AppSettings("AesKey"))
            RaiseEvent DataAdded(Nothing, New DataEventArgs With {.DecryptedData = decrypted})
        End If
    End Sub

    ''' <summary>Ends the listen, if there is one.</summary>
    Public Sub StopListening()
        SyncLock gate
            Dim request = listenRequest
            listenRequest = Nothing
            request?.Abort()
        End SyncLock
    End Sub

    ''' <summary>Deletes the node of the last id listened to, without waiting.</summary>
    Public Sub ClearDataOnFirebase()
        Dim url As String = nodeUrl
        If url IsNot Nothing Then Task.Run(Sub() DeleteNode(url))
    End Sub

    ''' <summary>Deletes the node of the last id listened to, and returns once done.</summary>
    Public Sub ClearDataOnFirebaseReg()
        If nodeUrl IsNot Nothing Then DeleteNode(nodeUrl)
    End Sub

    Private Sub DeleteNode(url As String)
        Try
            Dim request = WebRequest.Create(url)
            request.Method = "DELETE"
            request.GetResponse().Close()
        Catch ex As WebException
            Debug.WriteLine($"Deleting {url} failed: {ex.Message}")
        End Try
    End Sub
End Module
