Imports System.Configuration
Imports System.Data.SqlClient

Public Class sql

    ''' <summary>
    ''' Runs the query on its own connection and returns the first column of the first row as text.
    ''' Returns an empty string when there are no rows, when the value is NULL (DBNull converts to
    ''' an empty string) and on any error, so callers cannot tell these cases apart.
    ''' </summary>
    Public Function executeScalar(selectstring As String) As String

        Dim connection As New SqlConnection(ConfigurationManager.ConnectionStrings("npireferraltestConnectionString").ConnectionString)
        ' The connection lookup and Open sit outside the Try, so a missing configuration entry or
        ' a failed open reaches the caller instead of returning an empty string.
        connection.Open()

        Try
            Dim dbCommand As New SqlCommand(selectstring, connection)
            Dim x = dbCommand.ExecuteScalar
            executeScalar = If(x IsNot Nothing, x.ToString(), "")
            dbCommand.Dispose()
            connection.Close()
            Return executeScalar
        Catch ex As Exception
            connection.Close()
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Runs a caller-built command, so its parameters are kept. It has no Catch, so query errors
    ''' reach the caller; no rows or NULL give an empty string. The command is disposed afterwards
    ''' and cannot be reused.
    ''' </summary>
    Public Function executeScalar(ByVal cmd As SqlClient.SqlCommand) As String
        Dim connection As New SqlConnection(ConfigurationManager.ConnectionStrings("npireferraltestConnectionString").ConnectionString)
        Dim retVal As String
        cmd.Connection = connection
        cmd.Connection.Open()
        Try
            retVal = If(cmd.ExecuteScalar(), "").ToString()
        Finally
            cmd.Dispose()
            connection.Close()
        End Try
        Return retVal
    End Function
    ''' <summary>
    ''' Reads every row of the query into a DataTable named returnme. Any error jumps to L0 and
    ''' returns the function's unassigned result, which is Nothing, so callers must check for
    ''' Nothing before using the table.
    ''' </summary>
    Public Function executeNonScalar(ByVal selectstring As String) As Data.DataTable
        On Error GoTo L0
        Dim connection As New SqlConnection()

        connection = New SqlConnection(ConfigurationManager.ConnectionStrings("npireferraltestConnectionString").ConnectionString)
        connection.Open()
        Dim dbCommand As New SqlCommand(selectstring, connection)
        Dim reader As SqlDataReader = dbCommand.ExecuteReader()
        Dim table As DataTable

        table = New DataTable("returnme")
        ' Load consumes the reader's first result set; further result sets are not read.
        table.Load(reader)
        reader.Close()
        connection.Close()

        Return table
L0:
        connection.Close()
        Return executeNonScalar
    End Function
    ''' <summary>
    ''' Runs a caller-built command for its side effects through ExecuteScalar and discards the
    ''' result. The command is disposed afterwards.
    ''' </summary>
    Public Sub executeCommand(ByVal cmd As SqlClient.SqlCommand)
        Dim connection As New SqlConnection(ConfigurationManager.ConnectionStrings("npireferraltestConnectionString").ConnectionString)
        cmd.Connection = connection
        cmd.Connection.Open()
        Try
            cmd.ExecuteScalar()
        Finally
            cmd.Dispose()
            connection.Close()
        End Try
    End Sub

    'Direct execute sql command with CommandText. (There is no SqlParameter)
    Public Sub executeCommand(ByVal cmdText As String)
        Dim connection As New SqlConnection(ConfigurationManager.ConnectionStrings("npireferraltestConnectionString").ConnectionString)
        Dim cmd As New SqlCommand
        cmd.CommandText = cmdText

        cmd.Connection = connection
        cmd.Connection.Open()
        Try
            cmd.ExecuteScalar()
        Finally
            cmd.Dispose()
            connection.Close()
        End Try
    End Sub

    'Insert and Update command
    Public Function insertQR() As Guid

        ' The new Guid becomes the row's secret key and is returned, so the caller can later pass
        ' it to UpdateSoaperParameterResponse or deleteQR.
        Dim guid As Guid = Guid.NewGuid()
        Dim connectionString As String = ConfigurationManager.ConnectionStrings("npireferraltestConnectionString").ConnectionString
        Using connection As New SqlConnection(connectionString)
            ' Open the connection
            connection.Open()

            ' Define the insert SQL command
            Dim query As String = "INSERT INTO [dbo].[qr] (secretKey,response, date) VALUES (@secretKey, @response, @date)"

            ' Create a SqlCommand object
            Using cmd As New SqlCommand(query, connection)
                ' Add parameters for the insert command
                cmd.Parameters.AddWithValue("@secretKey", guid)
                ' A new row starts with an empty response, and UpdateSoaperParameterResponse fills
                ' it in later.
                cmd.Parameters.AddWithValue("@response", "")
                ' Stores local machine time, not UTC.
                cmd.Parameters.AddWithValue("@date", DateTime.Now)

                ' Execute the insert command
                cmd.ExecuteNonQuery()

                Return guid
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Removes every row whose secretKey equals the given text. When no row matches, nothing is
    ''' deleted and no error is raised.
    ''' </summary>
    Public Function deleteQR(secretKey As String) As Guid

        Dim guid As Guid = Guid.NewGuid()
        Dim connectionString As String = ConfigurationManager.ConnectionStrings("npireferraltestConnectionString").ConnectionString
        Using connection As New SqlConnection(connectionString)
            ' Open the connection
            connection.Open()

            ' Define the delete SQL command
            Dim query As String = "Delete from [dbo].[qr] where (secretKey) = (@secretKey)"

            ' Create a SqlCommand object
            Using cmd As New SqlCommand(query, connection)
                ' Add parameters for the delete command
                cmd.Parameters.AddWithValue("@secretKey", secretKey)

                ' Execute the delete command
                cmd.ExecuteNonQuery()

                Return guid
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Runs the query and returns each result set as one table of the DataSet. SqlDataAdapter.Fill
    ''' opens the closed connection itself and closes it again, so there is no explicit Open.
    ''' </summary>
    Public Function fillDataSet(ByVal selectd As String) As DataSet
        Dim strConnString As String = ConfigurationManager.ConnectionStrings("npireferraltestConnectionString").ConnectionString
        Using con As New SqlConnection(strConnString)
            Using sqlComm As New SqlCommand(selectd)
                ' Fill the DataSet.
                sqlComm.CommandType = CommandType.Text
                sqlComm.Connection = con
                Using sda As New SqlDataAdapter(sqlComm)
                    Dim ds As New DataSet()
                    sda.Fill(ds)
                    Return ds
                End Using
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Uses a caller-built command, so its parameters are kept. The Using block disposes that
    ''' command, and CommandType is forced to Text, so a stored-procedure name will not run as a
    ''' procedure.
    ''' </summary>
    Public Function fillDataSet(ByVal selectd As SqlCommand) As DataSet
        Dim strConnString As String = ConfigurationManager.ConnectionStrings("npireferraltestConnectionString").ConnectionString
        Using con As New SqlConnection(strConnString)
            Using sqlComm As SqlCommand = selectd
                ' Fill the DataSet.
                sqlComm.CommandType = CommandType.Text
                sqlComm.Connection = con
                Using sda As New SqlDataAdapter(sqlComm)
                    Dim ds As New DataSet()
                    sda.Fill(ds)
                    Return ds
                End Using
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Sets the response of the qr row whose secret key equals parameterKey. For example, a key
    ''' returned by insertQR changes that row's response from an empty string to parameterValue. An
    ''' unknown key updates zero rows and raises no error.
    ''' </summary>
    Public Sub UpdateSoaperParameterResponse(ByVal parameterKey As String, ByVal parameterValue As String)
        Dim connectionString As String = ConfigurationManager.ConnectionStrings("npireferraltestConnectionString").ConnectionString
        Dim query As String = "UPDATE [dbo].[qr] SET [response] = @ParameterValue WHERE [secretkey] = @ParameterKey"

        Using connection As New SqlConnection(connectionString)
            Using command As New SqlCommand(query, connection)

                ' Add parameter values
                command.Parameters.AddWithValue("@ParameterKey", parameterKey)
                ' Parameters are matched by name, so their order does not need to follow their
                ' order in the query text.
                command.Parameters.AddWithValue("@ParameterValue", parameterValue)

                ' Open the connection
                connection.Open()

                ' Execute the update query
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Class
