Imports System.Net
Imports Newtonsoft.Json

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the Firebase and SQL Server stand-ins where the program's settings point,
''' and a UI thread with one Form1 shown as the program shows it, beside a window over the whole screen
''' whose text box has the focus, so that beams are pasted there.
''' </summary>
Friend Module Harness
    Friend ReadOnly Key As String = ConfigurationManager.AppSettings("AesKey")
    Private ReadOnly databaseUrl As String = ConfigurationManager.AppSettings("FirebaseDatabaseUrl")
    Friend Form As Form1
    Friend PasteBox As TextBox

    Friend ReadOnly Started As Boolean
    Private ReadOnly sqlPort As String = ConfigurationManager.ConnectionStrings("npireferraltestConnectionString").ConnectionString.Split(","c, ";"c)(1)

    Sub New()
        ' Threads started here may not read this module's fields until its constructor has ended.
        Dim url As String = databaseUrl
        StartStandIn("Firebase.exe", $"{url}/ user@mail.example PASSWORD_PLACEHOLDER")
        StartStandIn("SqlServer.exe", $"{sqlPort} qr.sql")
        Dim ready As New ManualResetEventSlim
        Dim shown As Form1 = Nothing
        Dim box As TextBox = Nothing
        Background(Sub()
                       shown = New Form1()
                       shown.Show()
                       box = New TextBox
                       Dim target As New Form With {.StartPosition = FormStartPosition.Manual, .Bounds = Screen.PrimaryScreen.Bounds}
                       target.Controls.Add(box)
                       target.Show()
                       ready.Set()
                       Application.Run()
                   End Sub)
        ready.Wait()
        Form = shown
        PasteBox = box
        Started = WaitFor(Function() New Sockets.TcpClient("127.0.0.1", CInt(sqlPort)).Connected AndAlso Node("none") = "null")
    End Sub

    ''' <summary>Runs a stand-in in a process of its own, as the README starts it, until the tests end.</summary>
    Private Sub StartStandIn(program As String, arguments As String)
        Dim standIn = Process.Start(New ProcessStartInfo("mono", program & " " & arguments) With {.UseShellExecute = False, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory})
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() standIn.Kill()
    End Sub

    Private Sub Background(work As ThreadStart)
        Dim thread As New Thread(work) With {.IsBackground = True}
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
    End Sub

    Friend Function OnUi(Of T)(work As Func(Of T)) As T
        Return Form.Invoke(work)
    End Function

    Friend Sub OnUi(work As Action)
        Form.Invoke(work)
    End Sub

    Friend Function WaitFor(condition As Func(Of Boolean)) As Boolean
        For attempt As Integer = 1 To 100
            Try
                If condition() Then Return True
            Catch
            End Try
            Thread.Sleep(100)
        Next
        Return False
    End Function

    ''' <summary>Clicks Connect (Refresh once connected).</summary>
    Friend Function Connect() As String
        Return OnUi(Function()
                        PasteBox.Clear()
                        Form.NotifyIcon1.BalloonTipText = ""
                        Form.Button1.PerformClick()
                        Return Field("uniqueIDholder")
                    End Function)
    End Function

    Friend Function Field(name As String) As Object
        Return GetType(Form1).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form)
    End Function

    ''' <summary>Runs a private event handler of Form1 on the UI thread, the given number of times in a row.</summary>
    Friend Sub CallHandler(name As String, Optional times As Integer = 1)
        Dim handler = GetType(Form1).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance)
        OnUi(Sub()
                 For count As Integer = 1 To times
                     handler.Invoke(Form, {Nothing, EventArgs.Empty})
                 Next
             End Sub)
    End Sub

    ''' <summary>What a phone does: the text encrypted with the configured key, pushed to the id's node.</summary>
    Friend Sub Beam(id As String, text As String)
        ' The user's window has the focus; under Mono the balloon of a beam before may have taken it.
        OnUi(Sub()
                 PasteBox.FindForm().Activate()
                 PasteBox.Focus()
                 PasteBox.Select(PasteBox.TextLength, 0)
             End Sub)
        Using client As New WebClient
            client.UploadString(NodeUrl(id), JsonConvert.SerializeObject(New encryption().EncryptAES256(text, Key)))
        End Using
    End Sub

    Friend Function Node(id As String) As String
        Using client As New WebClient
            Return client.DownloadString(NodeUrl(id))
        End Using
    End Function

    Private Function NodeUrl(id As String) As String
        Return $"{databaseUrl}/{id}.json?auth={FirebaseAuth.GetIdTokenAndUid("user@mail.example", "PASSWORD_PLACEHOLDER").Item1}"
    End Function

    ''' <summary>This process's connections to the SQL Server stand-in, pooled ones included.</summary>
    Friend Function SqlConnections() As Integer
        Return NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections().Count(Function(c) c.RemoteEndPoint.Port = CInt(sqlPort) AndAlso c.State = NetworkInformation.TcpState.Established)
    End Function

    Friend Function Pasted() As String
        Return OnUi(Function() PasteBox.Text)
    End Function
End Module
