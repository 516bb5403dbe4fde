''' <summary>
''' ExecuteNonQueryStoredProcedure against the MariaDB server that tests/run.sh starts, through
''' the ODBC provider and MariaDB's ODBC driver. The GENERICADAPTER_DB_* variables override
''' server, database, user and password.
''' </summary>
Public Class MariaDbTests

    ''' <summary>
    ''' Registering in the shared constructor makes the "System.Data.Odbc" name resolvable through
    ''' DbProviderFactories before any test builds a GenericAdapter by that name.
    ''' </summary>
    Shared Sub New()
        DbProviderFactories.RegisterFactory("System.Data.Odbc", OdbcFactory.Instance)
    End Sub

    ''' <summary>
    ''' The fallback applies only when the variable is absent; for example, with
    ''' GENERICADAPTER_DB_SERVER unset the server is 127.0.0.1.
    ''' </summary>
    Private Shared Function Setting(ByVal name As String, ByVal fallback As String) As String
        Return If(Environment.GetEnvironmentVariable("GENERICADAPTER_DB_" & name), fallback)
    End Function

    <Fact>
    Public Sub StoredProcedureWritesItsParameters()
        Dim info As New ConnectionStringInfo
        ' DataSource is set first because it is reused below as the value of the Server property.
        info.DataSource = Setting("SERVER", "127.0.0.1")
        info.AddConnectionProperty("Driver", "MariaDB Unicode")
        info.AddConnectionProperty("Server", info.DataSource)
        info.AddConnectionProperty("Database", Setting("NAME", "genericadapter"))
        info.AddConnectionProperty("Uid", Setting("USER", "genericadapter"))
        info.AddConnectionProperty("Pwd", Setting("PASSWORD", "genericadapter"))
        Dim adapter As New GenericAdapter("System.Data.Odbc", info)
        ' Dropping the table and procedure before creating them lets the test run again against
        ' the same database.
        For Each statement As String In {"DROP TABLE IF EXISTS entries", "CREATE TABLE entries (name VARCHAR(50), amount INT)",
                                         "DROP PROCEDURE IF EXISTS add_entry",
                                         "CREATE PROCEDURE add_entry(IN p_name VARCHAR(50), IN p_amount INT) INSERT INTO entries VALUES (p_name, p_amount)"}
            Assert.NotNull(adapter.ExecuteQueryCommands(statement))
        Next
        ' ODBC binds "?" markers by position, so the array order must match the procedure's
        ' parameter order.
        Assert.True(adapter.ExecuteNonQueryStoredProcedure("{call add_entry(?, ?)}",
                                                            {New OdbcParameter("p_name", "Ann"), New OdbcParameter("p_amount", 5)}))
        Dim entries As DataTable = adapter.ExecuteQueryCommands("SELECT name, amount FROM entries")
        Assert.Equal(New Object() {"Ann", 5}, entries.Rows.Cast(Of DataRow).Single().ItemArray)
        ' Nothing is passed for the parameters, and an unknown procedure is expected to give
        ' False, not an exception.
        Assert.False(adapter.ExecuteNonQueryStoredProcedure("{call no_such_procedure()}", Nothing))
    End Sub
End Class
