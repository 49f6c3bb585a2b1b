''' <summary>Form1's jobs through FirebaseAuth, against the Firebase stand-in.</summary>
Public Class Form1Tests
    ''' <summary>
    ''' The tests read this file, delete it and plant their own token in it, always encrypted with
    ''' the configured key.
    ''' </summary>
    Private ReadOnly tokenFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Soaper", "Token.dat")
    Private ReadOnly crypto As New encryption

    Public Sub New()
        Assert.True(Started)
    End Sub

    <Fact>
    Public Sub ConnectShowsTheQrOfAFreshIdAndStoresTheToken()
        Dim before As String = Field("uniqueIDholder")
        Dim id As String = Connect()
        Assert.NotEqual(before, id)
        Assert.True(OnUi(Function() Form.picBoxQR.Visible AndAlso Form.picBoxQR.Image IsNot Nothing AndAlso Form.Button1.Text = "Refresh" AndAlso Form.btnLogout.Enabled))
        Assert.NotEmpty(crypto.DecryptAES256(File.ReadAllText(tokenFile), Key))
        ' The account's password is a setting, not text in the program.
        Dim latin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)
        ' Latin-1 maps every byte to one character, and the password is searched as its UTF-16
        ' bytes, the form string literals take inside a .NET assembly.
        Dim program As String = latin1.GetString(File.ReadAllBytes(GetType(Form1).Assembly.Location))
        Assert.DoesNotContain(latin1.GetString(Text.Encoding.Unicode.GetBytes(ConfigurationManager.AppSettings("FirebasePassword"))), program)
    End Sub

    <Fact>
    Public Sub BeamsArePastedInOrderWithTheBalloon()
        Dim id As String = Connect()
        ' WebClient's UploadString posts by default, so each beam becomes a new child under the id
        ' rather than overwriting the one before.
        Beam(id, "first ")
        Assert.True(WaitFor(Function() Pasted() = "first "))
        Beam(id, "second")
        Assert.True(WaitFor(Function() Pasted() = "first second"))
        Assert.Equal("Recieved Beam.", OnUi(Function() Form.NotifyIcon1.BalloonTipText))
        Assert.Equal("second", OnUi(Function() Clipboard.GetText()))
    End Sub

    <Fact>
    Public Sub AnEmptyBeamTakesTheClipboardErrorPath()
        Dim id As String = Connect()
        Beam(id, "")
        ' With nothing pasted, the balloon text stays empty through all 100 tries of 100 ms, so
        ' this check takes about ten seconds.
        Assert.False(WaitFor(Function() OnUi(Function() Form.NotifyIcon1.BalloonTipText) <> ""))
        Beam(id, "after")
        Assert.True(WaitFor(Function() Pasted() = "after"))
    End Sub

    <Fact>
    Public Sub RefreshListensAtTheNewIdOnly()
        Dim oldId As String = Connect()
        Dim newId As String = Connect()
        Beam(oldId, "old")
        Beam(newId, "new")
        Assert.True(WaitFor(Function() Pasted() = "new"))
        ' One more second gives a beam sent to the old id time to arrive, which would change the
        ' pasted text if the program still listened there.
        Thread.Sleep(1000)
        Assert.Equal("new", Pasted())
    End Sub

    <Fact>
    Public Sub DisconnectStopsListeningAndDeletesTheNode()
        Dim id As String = Connect()
        Beam(id, "kept")
        Assert.True(WaitFor(Function() Pasted() = "kept"))
        OnUi(Sub() Form.btnLogout.PerformClick())
        Assert.True(OnUi(Function() Form.Button1.Text = "Connect" AndAlso Not Form.btnLogout.Enabled))
        Assert.True(WaitFor(Function() Node(id) = "null"))
        Beam(id, "late")
        Thread.Sleep(1000)
        Assert.Equal("kept", Pasted())
    End Sub

    <Fact>
    Public Sub ClosingTheWindowDeletesTheNode()
        Dim id As String = Connect()
        Beam(id, "x")
        Assert.True(WaitFor(Function() Pasted() = "x"))
        Dim keepOpen As FormClosingEventHandler = Sub(sender, e) e.Cancel = True
        OnUi(Sub()
                 AddHandler Form.FormClosing, keepOpen
                 Form.Close()
                 RemoveHandler Form.FormClosing, keepOpen
             End Sub)
        ' This is checked without waiting, so the node must already be gone when Close returns,
        ' even though the close was cancelled.
        Assert.Equal("null", Node(id))
    End Sub

    <Fact>
    Public Sub RefreshTimerSignsInAndListensAgainWithoutRepeats()
        Dim id As String = Connect()
        Beam(id, "one")
        Assert.True(WaitFor(Function() Pasted() = "one"))
        ' The file can only reappear if the tick handler signed in again and stored a token.
        File.Delete(tokenFile)
        CallHandler("refreshTimer_Tick")
        Assert.True(WaitFor(Function() File.Exists(tokenFile)))
        Beam(id, "two")
        Assert.True(WaitFor(Function() Pasted() = "onetwo"))
        ' ListenToChanges keeps the delivered paths when the id stays the same, so the first put
        ' of the whole node on the new listen must not paste "one" again.
        Thread.Sleep(1000)
        Assert.Equal("onetwo", Pasted())
    End Sub

    <Fact>
    Public Sub UnknownStoredTokenFallsBackToThePassword()
        Directory.CreateDirectory(Path.GetDirectoryName(tokenFile))
        File.WriteAllText(tokenFile, crypto.EncryptAES256("unknown", Key))
        Dim id As String = Connect()
        Assert.True(WaitFor(Function() crypto.DecryptAES256(File.ReadAllText(tokenFile), Key) <> "unknown"))
        Beam(id, "ok")
        Assert.True(WaitFor(Function() Pasted() = "ok"))
    End Sub

    <Fact>
    Public Sub WrongPasswordOrUnknownRefreshTokenGivesNothing()
        Assert.Null(FirebaseAuth.GetIdTokenAndUid("user@mail.example", "wrong").Item1)
        Assert.Null(FirebaseAuth.RefreshIdToken("unknown").Result.Item1)
    End Sub
End Class
