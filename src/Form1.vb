' Pairs this desktop window with another device by showing a QR code for a fresh GUID, then waits
' for data tied to that GUID. Timer1 polls a SQL table for an encrypted response until its
' countdown ends. Button1_Click signs in to Firebase, first with a stored refresh token and
' otherwise with email and password, and starts FirebaseAuth.ListenToChanges for that GUID. Each
' item FirebaseAuth.DataAdded raises is pasted into the focused window. The refresh token is kept
' AES-encrypted in a file under LocalApplicationData, and refreshTimer repeats the sign-in so the
' listener gets a new ID token.
Imports System.Security.Cryptography
Imports WindowsInput
Imports WindowsInput.Native
Imports QRCoder
Imports System.Web
Imports System.IO

Public Class Form1
    ''' <summary>
    ''' Holds the GUID last shown as a QR code; the SQL poll, deleteQR and the Firebase listener all
    ''' use it as their key.
    ''' </summary>
    Dim uniqueIDholder As String
    Private timeCounter As Integer
    Private path As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
    Private fullPath As String = IO.Path.Combine(path, "Soaper", "Token.dat")
    ''' <summary>
    ''' The same configured key encrypts the stored refresh token and decrypts SQL responses.
    ''' </summary>
    Dim base64Key As String = ConfigurationManager.AppSettings("AesKey")
    Dim refreshTimer As Timer
    Public Sub New()
        InitializeComponent()

        ' DataAdded can be raised from the listener's background thread, so OnDataAdded moves
        ' itself to the UI thread before it touches the clipboard.
        AddHandler FirebaseAuth.DataAdded, AddressOf OnDataAdded
    End Sub

    Private Sub OnDataAdded(sender As Object, e As FirebaseAuth.DataEventArgs)
        ' Check if we need to invoke the method on the main thread
        If Me.InvokeRequired Then
            ' Calls this same handler again on the UI thread with the same arguments and returns,
            ' so the clipboard code only ever runs on the UI thread.
            Me.Invoke(New Action(Of Object, FirebaseAuth.DataEventArgs)(AddressOf OnDataAdded), sender, e)
            Return
        End If
        Debug.WriteLine("copying to clipboard")
        Try
            ' The text is pasted by simulating Ctrl+V into whatever window has focus, so the
            ' clipboard has to be set first; any exception skips the paste and the balloon tip.
            Clipboard.SetText(e.DecryptedData)
            ' Add a small delay
            System.Threading.Thread.Sleep(100)
            Dim inputSimulator As New InputSimulator()
            inputSimulator.Keyboard.ModifiedKeyStroke(VirtualKeyCode.CONTROL, VirtualKeyCode.VK_V)
            NotifyIcon1.BalloonTipText = "Recieved Beam."
            NotifyIcon1.ShowBalloonTip(1000)
        Catch
            Debug.WriteLine("error with clipboard")
        End Try
    End Sub

    Private Sub GenerateQRCode()
        Dim uniqueID As Guid = Guid.NewGuid()
        uniqueIDholder = uniqueID.ToString()

        Dim qrGenerator As New QRCodeGenerator()
        ' The GUID string is encoded with error-correction level Q.
        Dim qrCodeData As QRCodeData = qrGenerator.CreateQrCode(uniqueID.ToString(), QRCodeGenerator.ECCLevel.Q)

        ' Calculate the module size based on the pictureBoxQR dimensions and the qrCodeData
        Dim moduleSize As Integer = CInt(Math.Min(picBoxQR.Width, picBoxQR.Height) / qrCodeData.ModuleMatrix.Count)

        Dim qrCode As New QRCode(qrCodeData)
        Dim qrCodeBitmap As Bitmap = qrCode.GetGraphic(moduleSize)

        ' Disposes the previous bitmap before replacing it, so repeated refreshes don't hold old
        ' images.
        picBoxQR.Image?.Dispose()
        picBoxQR.Image = qrCodeBitmap
        ' Timer1_Tick counts this down by one per tick, so the code stays valid for 60 ticks.
        timeCounter = 60
        Timer1.Start()
    End Sub
    Private Function RetrieveRefreshToken() As String
        Dim path As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Dim fullPath As String = IO.Path.Combine(path, "Soaper", "Token.dat")

        If Not IO.File.Exists(fullPath) Then
            ' Nothing means no stored token, and ExecuteFirebaseLogic then signs in with email and
            ' password.
            Return Nothing
        End If

        Try
            Dim cipherText As String = File.ReadAllText(fullPath)
            Dim decryption As New encryption

            Return decryption.DecryptAES256(cipherText, base64Key)
        Catch ex As Exception
            Debug.WriteLine($"Error retrieving the token: {ex.Message}")
            ' A read or decryption failure also returns Nothing, which leads to a fresh password
            ' sign-in.
            Return Nothing
        End Try
    End Function
    Private Sub StoreRefreshToken(refreshToken As String)
        Dim path As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Dim folderPath As String = IO.Path.Combine(path, "Soaper")
        Dim fullPath As String = IO.Path.Combine(folderPath, "Token.dat")

        ' Create the folder if it doesn't exist
        If Not Directory.Exists(folderPath) Then
            Directory.CreateDirectory(folderPath)
        End If

        Try
            Dim encryption As New encryption
            Dim cipherText As String = encryption.EncryptAES256(refreshToken, base64Key)
            ' WriteAllText overwrites any earlier token. Errors are only logged, so the next
            ' sign-in falls back to the password again.
            File.WriteAllText(fullPath, cipherText)
        Catch ex As Exception
            Debug.WriteLine($"Error storing the token: {ex.Message}")
        End Try
    End Sub
    Private Sub DeleteRefreshToken()
        Dim path As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Dim fullPath As String = IO.Path.Combine(path, "Soaper", "Token.dat")

        If File.Exists(fullPath) Then
            Try
                File.Delete(fullPath)
                Debug.WriteLine("Refresh token deleted successfully.")
            Catch ex As Exception
                Debug.WriteLine($"Error deleting the token: {ex.Message}")
            End Try
        End If
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        timeCounter -= 1
        Dim sql As New sql
        If timeCounter = 0 Then
            Timer1.Enabled = False
            ' When the countdown expires, the pending row is deleted and the QR code is hidden, so
            ' it can't be scanned any more.
            sql.deleteQR(uniqueIDholder)
            picBoxQR.Visible = False
        End If
        Dim answer As String = sql.executeScalar("select response from qr where secretKey='" & uniqueIDholder & "'")

        Dim encryption As New encryption
        ' Trim turns a Nothing result from executeScalar into "", so the code treats a missing row
        ' as no response yet.
        If Trim(answer) <> "" Then 'response has been made
            answer = encryption.DecryptAES256(answer, Me.base64Key)

            ' For example, "a%0Ab" decodes to "a" + LF + "b", which becomes "a<br/>b".
            answer = HttpUtility.UrlDecode(answer).Replace(vbLf, "<br/>")
            Debug.WriteLine(answer)
            picBoxQR.Visible = False

            sql.deleteQR(uniqueIDholder)
            Timer1.Enabled = False
        End If


    End Sub

    Private Sub btnLogout_Click(sender As Object, e As EventArgs) Handles btnLogout.Click
        disconnect()
        btnLogout.Enabled = False
        Button1.Text = "Connect"
    End Sub

    Private Sub disconnect()
        ' Stops the current listener before the Firebase data is cleared.
        FirebaseAuth.StopListening()
        FirebaseAuth.ClearDataOnFirebase()
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        FirebaseAuth.ClearDataOnFirebaseReg()
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        NotifyIcon1.Visible = True
    End Sub

    Private Sub NotifyIcon1_DoubleClick(sender As Object, e As EventArgs) Handles NotifyIcon1.DoubleClick
        Me.WindowState = FormWindowState.Normal
    End Sub

    Private Sub ToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem1.Click
        Application.Exit()
    End Sub
    Private Async Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Any earlier listener is stopped before a new GUID replaces uniqueIDholder.
        disconnect()
        btnLogout.Enabled = True
        Button1.Text = "Refresh"

        GenerateQRCode()

        picBoxQR.Visible = True

        ' Create timer if not already created
        If refreshTimer Is Nothing Then
            refreshTimer = New Timer()
            refreshTimer.Interval = 3540000 ' 59 minutes
            AddHandler refreshTimer.Tick, AddressOf refreshTimer_Tick
            refreshTimer.Start()
        End If

        FirebaseAuth.GetIdTokenAndUid(ConfigurationManager.AppSettings("FirebaseEmail"), ConfigurationManager.AppSettings("FirebasePassword"))
        Await ExecuteFirebaseLogic()
    End Sub
    Private Async Function ExecuteFirebaseLogic() As Task
        Dim refreshToken As String = RetrieveRefreshToken()
        Dim idToken As String = Nothing
        Dim userId As String = Nothing

        ' Authenticate using the stored refresh token if available
        If Not String.IsNullOrEmpty(refreshToken) Then
            Debug.WriteLine("Attempting to get ID token using refresh token...")
            ' Item1 is the ID token and Item2 the user ID. If either is empty, the password path
            ' below is used.
            Dim tokenResult = Await FirebaseAuth.RefreshIdToken(refreshToken)
            idToken = tokenResult.Item1
            userId = tokenResult.Item2
        End If

        ' If the refresh token doesn't exist or failed, authenticate using email and password
        If String.IsNullOrEmpty(idToken) OrElse String.IsNullOrEmpty(userId) Then
            Debug.WriteLine("Using email and password to authenticate...")
            Dim loginResult = FirebaseAuth.GetIdTokenAndUid(ConfigurationManager.AppSettings("FirebaseEmail"), ConfigurationManager.AppSettings("FirebasePassword"))
            idToken = loginResult.Item1
            userId = loginResult.Item2
            refreshToken = loginResult.Item3 ' Extract the refresh token

            ' Store the refresh token for future authentications
            StoreRefreshToken(refreshToken)
        End If

        If idToken IsNot Nothing AndAlso userId IsNot Nothing Then
            Debug.WriteLine($"Obtained User ID: {userId}... listening to firebase")
            Debug.WriteLine($"Obtained ID Token: {idToken}... listening to firebase")
            ' Runs the listener on the thread pool without awaiting it, so the UI stays
            ' responsive. The lambda reads uniqueIDholder when it runs, which after Button1_Click
            ' is the GUID just generated.
            Task.Run(Sub() FirebaseAuth.ListenToChanges(idToken, Me.uniqueIDholder))

        Else
            Debug.WriteLine("Failed to obtain ID token and/or UID.")
        End If

    End Function
    Private Async Sub refreshTimer_Tick(sender As Object, e As EventArgs)
        Try
            ' Each tick signs in again and starts ListenToChanges with the new ID token.
            ' Exceptions are caught here because an Async Sub has no caller to pass them to.
            Await ExecuteFirebaseLogic()
            Debug.WriteLine("Refreshing token")
        Catch failure As Exception
            Debug.WriteLine($"Error whiel refreshing token: {failure.Message}")
        End Try
    End Sub

End Class
