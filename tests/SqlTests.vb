
''' <summary>sql.vb and Form1's Timer1, against the SQL Server stand-in.</summary>
Public Class SqlTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each fact, so each test gets its own sql
    ''' object.
    ''' </summary>
    Private ReadOnly data As New sql

    Public Sub New()
        ' Every fact fails at construction unless Started is true.
        Assert.True(Started)
    End Sub

    Private Function RowCount(key As String) As String
        ' The count comes back as text, such as "1" or "0", because the tests compare
        ' executeScalar results as strings.
        Return data.executeScalar($"select count(*) from qr where secretKey='{key}'")
    End Function

    Private Sub InsertRow(key As String, response As String)
        Dim insert As New SqlCommand("INSERT INTO qr (secretKey, response, date) VALUES (@secretKey, @response, @date)")
        insert.Parameters.AddWithValue("@secretKey", key)
        insert.Parameters.AddWithValue("@response", response)
        ' The date column is filled with the current local time.
        insert.Parameters.AddWithValue("@date", DateTime.Now)
        data.executeCommand(insert)
    End Sub

    <Fact>
    Public Sub QrRowLivesFromInsertToDelete()
        Dim key As String = data.insertQR().ToString()
        Dim query As String = $"select response from qr where secretKey='{key}'"
        Assert.Equal("1", RowCount(key))
        ' A fresh row's response reads as empty text, since executeScalar turns a null result into
        ' "".
        Assert.Equal("", data.executeScalar(query))
        data.UpdateSoaperParameterResponse(key, "answer")
        Assert.Equal("answer", data.executeScalar(query))
        ' The update and delete calls with a key that has no row must finish without throwing and
        ' must leave the real row alone.
        data.UpdateSoaperParameterResponse("unknown", "x")
        data.deleteQR("unknown")
        data.deleteQR(key)
        Assert.Equal("0", RowCount(key))
    End Sub

    <Fact>
    Public Sub ExecuteScalarGivesEmptyTextForNoRowNullOrFailure()
        ' A null value, an empty result and a query on a table that does not exist all give "".
        Assert.Equal("", data.executeScalar("select null"))
        Assert.Equal("", data.executeScalar("select 1 where 1 = 0"))
        Assert.Equal("", data.executeScalar("select * from missing"))
        Dim command As New SqlCommand("select @value")
        command.Parameters.AddWithValue("@value", "kept")
        ' The command overload sends its parameters through, so the bound value comes back
        ' unchanged.
        Assert.Equal("kept", data.executeScalar(command))
        Assert.Equal("", data.executeScalar(New SqlCommand("select 1 where 1 = 0")))
    End Sub

    <Fact>
    Public Sub ExecuteNonScalarGivesTheRowsOrNothing()
        Dim table As DataTable = data.executeNonScalar("select 1 as a union all select 2")
        ' executeNonScalar names the table it returns "returnme".
        Assert.Equal("returnme", table.TableName)
        Assert.Equal(2, table.Rows.Count)
        Assert.Null(data.executeNonScalar("select * from missing"))
        ' Each call hands its connection back to the pool, whether the query ran or failed.
        Dim before As Integer = SqlConnections()
        For count As Integer = 1 To 5
            data.executeNonScalar("select 1")
            data.executeNonScalar("select * from missing")
        Next
        ' Ten calls opened fewer than five new connections, which shows that connections are
        ' reused.
        Assert.True(SqlConnections() - before < 5)
    End Sub

    <Fact>
    Public Sub FillDataSetAndExecuteCommandRunStatements()
        data.executeCommand("create table notes (body nvarchar(100))")
        InsertRow(Guid.NewGuid().ToString(), "unused")
        Dim insert As New SqlCommand("insert into notes values (@body)")
        insert.Parameters.AddWithValue("@body", "hello")
        data.executeCommand(insert)
        ' A batch with two selects fills one table per statement.
        Assert.Equal(2, data.fillDataSet("select * from notes; select * from qr").Tables.Count)
        Dim query As New SqlCommand("select body from notes where body = @body")
        query.Parameters.AddWithValue("@body", "hello")
        Assert.Equal("hello", data.fillDataSet(query).Tables(0).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub Timer1TakesTheResponseAndHidesTheQr()
        Dim id As String = Connect()
        ' The reply is URL-escaped and then AES-encrypted with Key before it is stored as the
        ' response for the id.
        InsertRow(id, New encryption().EncryptAES256(Uri.EscapeDataString("a reply"), Key))
        ' WaitFor polls the condition, and OnUi reads the control on the form's UI thread.
        Assert.True(WaitFor(Function() Not OnUi(Function() Form.picBoxQR.Visible)))
        ' Once the response is taken, its row is deleted.
        Assert.Equal("0", RowCount(id))
    End Sub

    <Fact>
    Public Sub Timer1ExpiresTheQrAfterSixtySeconds()
        Dim id As String = Connect()
        InsertRow(id, "")
        ' With an empty response, 58 ticks leave the QR visible, and two more ticks, 60 in all,
        ' hide it and remove the row.
        CallHandler("Timer1_Tick", 58)
        Assert.True(OnUi(Function() Form.picBoxQR.Visible))
        CallHandler("Timer1_Tick", 2)
        Assert.False(OnUi(Function() Form.picBoxQR.Visible))
        Assert.Equal("0", RowCount(id))
    End Sub
End Class
