''' <summary>
''' The jobs of GenericAdapter on a SQLite file, through the ODBC provider and the SQLite3 driver.
''' Each test has a fresh folder holding table people (id, name, age) with three rows.
''' </summary>
Public Class SqliteTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own temporary folder, which
    ''' Dispose removes.
    ''' </summary>
    Private ReadOnly _folder As String = Directory.CreateTempSubdirectory().FullName

    ''' <summary>
    ''' The provider is registered once for the class, before any constructor asks GenericAdapter
    ''' for "System.Data.Odbc".
    ''' </summary>
    Shared Sub New()
        DbProviderFactories.RegisterFactory("System.Data.Odbc", OdbcFactory.Instance)
    End Sub

    Public Sub New()
        ' The fixture is built with plain ODBC, not GenericAdapter, so setup does not depend on
        ' the code under test. Bob's NULL age exercises DBNull handling.
        Using conn As New OdbcConnection("Driver=SQLite3;Database=" & _folder & "/test.db")
            conn.Open()
            Using cmd As New OdbcCommand("CREATE TABLE people (id INTEGER PRIMARY KEY, name TEXT, age INTEGER);" &
                                         "INSERT INTO people VALUES (1, 'Ann', 30), (2, 'Bob', NULL), (3, 'Cy', 41)", conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive flag also removes test.db and any other file a test created.
        Directory.Delete(_folder, True)
    End Sub

    ''' <summary>
    ''' The adapter is expected to replace "{FilePath}" with DataBaseFilePath; with folder /tmp/a,
    ''' Database becomes /tmp/a/test.db, as CreateConnectionStringFillsFilePath checks.
    ''' </summary>
    Private Shared Function NewInfo(ByVal folder As String) As ConnectionStringInfo
        Dim info As New ConnectionStringInfo
        info.DataSource = "{FilePath}/test.db"
        info.AddConnectionProperty("Driver", "SQLite3")
        info.AddConnectionProperty("Database", "{FilePath}/test.db")
        info.DataBaseFilePath = folder
        Return info
    End Function

    Private Function NewAdapter() As GenericAdapter
        Return New GenericAdapter("System.Data.Odbc", NewInfo(_folder))
    End Function

    ''' <summary>
    ''' Values come back in row order as an Object array, so Assert.Equal compares them element by
    ''' element.
    ''' </summary>
    Private Shared Function Column(ByVal table As DataTable, ByVal name As String) As Object()
        Return table.Rows.Cast(Of DataRow).Select(Function(r) r(name)).ToArray()
    End Function

    <Fact>
    Public Sub CreateConnectionStringFillsFilePath()
        Dim adapter As New GenericAdapter("System.Data.Odbc")
        Dim info As ConnectionStringInfo = NewInfo(_folder)
        info.ProviderName = "SomeProvider"
        ' Parsing the result back through DbConnectionStringBuilder makes the checks independent
        ' of key order and quoting. ProviderName is expected under "Provider" and DataSource under
        ' "Data Source".
        Dim built As New DbConnectionStringBuilder With {.ConnectionString = adapter.CreateConnectionString(info)}
        Assert.Equal("SomeProvider", CStr(built("Provider")))
        Assert.Equal(_folder & "/test.db", CStr(built("Data Source")))
        Assert.Equal(_folder & "/test.db", CStr(built("Database")))
        Assert.Null(adapter.CreateConnectionString(Nothing))
    End Sub

    <Fact>
    Public Sub ConstructionAndSetConnectionString()
        Dim adapter As New GenericAdapter("System.Data.Odbc")
        Assert.True(adapter.SetConnectionString(NewInfo(_folder)))
        Assert.Equal(3, adapter.ExecuteTableCommand("people").Rows.Count)
        Assert.False(adapter.SetConnectionString(Nothing))
        ' A null info is expected to throw ArgumentNullException, and an unregistered provider
        ' name is expected to throw ArgumentException or a subclass of it.
        Assert.Throws(Of ArgumentNullException)(Function() New GenericAdapter("System.Data.Odbc", Nothing))
        Assert.ThrowsAny(Of ArgumentException)(Function() New GenericAdapter("No.Such.Provider", NewInfo(_folder)))
    End Sub

    <Fact>
    Public Sub GetTableNamesListsTheTables()
        Dim names As DataTable = NewAdapter().GetTableNames()
        Assert.Equal(GenericAdapter.TableNamesSchema.TableName, names.TableName)
        Assert.Equal(New Object() {"people"}, Column(names, GenericAdapter.TableNamesSchema.ColumnName))
    End Sub

    <Fact>
    Public Sub ExecuteTableCommandReadsEveryRowWithTypes()
        Dim adapter As GenericAdapter = NewAdapter()
        Dim people As DataTable = adapter.ExecuteTableCommand("people")
        Assert.Equal(New Object() {"Ann", "Bob", "Cy"}, Column(people, "name"))
        Assert.Equal(GetType(Integer), people.Columns("age").DataType)
        ' Rows(1) is Bob, whose age was inserted as NULL.
        Assert.Equal(DBNull.Value, people.Rows(1)("age"))
        ' A missing table is expected to yield Nothing rather than an exception.
        Assert.Null(adapter.ExecuteTableCommand("missing"))
    End Sub

    <Fact>
    Public Sub ExecuteTableCommandWithCapGivesStrings()
        Dim adapter As GenericAdapter = NewAdapter()
        ' With a cap of 2, only Ann and Bob come back, every value as a String, and Bob's NULL
        ' becomes "". A cap of 0 still gives the three columns.
        Dim people As DataTable = adapter.ExecuteTableCommand("people", 2)
        Assert.Equal(New Object() {"30", ""}, Column(people, "age"))
        Assert.Equal(GetType(String), people.Columns("age").DataType)
        Dim empty As DataTable = adapter.ExecuteTableCommand("people", 0)
        Assert.Equal(3, empty.Columns.Count)
        Assert.Equal(0, empty.Rows.Count)
    End Sub

    <Fact>
    Public Sub SubclassWritesChangesThroughTheDataAdapter()
        ' InternalCreateDataAdapter is reachable only from a subclass, so UpdatingAdapter exposes
        ' it.
        Dim adapter As New UpdatingAdapter(NewInfo(_folder))
        Dim dataAdapter As IDbDataAdapter = adapter.CreateDataAdapter("people")
        Dim ds As New DataSet
        dataAdapter.Fill(ds)
        ds.Tables("people").Rows(0)("name") = "Anna"
        ds.Tables("people").Rows.Add(4, "Dee", 25)
        dataAdapter.Update(ds)
        Assert.Equal(New Object() {"Anna", "Bob", "Cy", "Dee"}, Column(adapter.ExecuteTableCommand("people"), "name"))
        adapter.ExecuteQueryCommands("CREATE TABLE notes (body TEXT)")
        ' For notes, which has no primary key, the data adapter is expected to be Nothing.
        Assert.Null(adapter.CreateDataAdapter("notes"))
    End Sub

    <Fact>
    Public Sub ExecuteQueryCommandsReadsRowsAndRunsStatements()
        Dim adapter As GenericAdapter = NewAdapter()
        Dim adults As DataTable = adapter.ExecuteQueryCommands("SELECT name, age FROM people WHERE age > 20 ORDER BY id")
        Assert.Equal(New Object() {"Ann", "Cy"}, Column(adults, "name"))
        Assert.Equal(GetType(Integer), adults.Columns("age").DataType)
        ' A statement that returns no rows is expected to give an empty table, not Nothing;
        ' Program.vb relies on this to tell success from failure.
        Assert.Equal(0, adapter.ExecuteQueryCommands("CREATE TABLE notes (body TEXT)").Rows.Count)
        Assert.Equal(0, adapter.ExecuteTableCommand("notes").Rows.Count)
    End Sub

    <Fact>
    Public Sub ExecuteQueryCommandsWithRetries()
        Dim adapter As GenericAdapter = NewAdapter()
        ' Even with the second argument, a failing query is expected to give Nothing.
        Assert.Null(adapter.ExecuteQueryCommands("SELECT * FROM missing", 2))
        Assert.Equal(3, adapter.ExecuteQueryCommands("SELECT * FROM people", 2).Rows.Count)
    End Sub

    <Fact>
    Public Sub ExecuteScalarGivesTheFirstValue()
        Dim adapter As GenericAdapter = NewAdapter()
        Assert.Equal(3, CInt(adapter.ExecuteScalar("SELECT COUNT(*) FROM people")))
        Assert.Null(adapter.ExecuteScalar("SELECT COUNT(*) FROM missing"))
    End Sub

    <Fact>
    Public Sub ConnectionPingAndTestConnection()
        Dim adapter As GenericAdapter = NewAdapter()
        Dim good As String = "Driver=SQLite3;Database=" & _folder & "/other.db"
        Const bad As String = "Driver=No Such Driver"
        ' Explicit connection strings are checked on their own, apart from the adapter's
        ' configured connection.
        Assert.True(adapter.ConnectionPing(good))
        Assert.True(adapter.TestConnection(good))
        Assert.False(adapter.ConnectionPing(bad))
        Assert.False(adapter.TestConnection(bad))
        ' With no argument, the adapter's own test.db connection is pinged.
        Assert.True(adapter.ConnectionPing())
    End Sub

    Private Class UpdatingAdapter
        Inherits GenericAdapter

        Public Sub New(ByVal info As ConnectionStringInfo)
            MyBase.New("System.Data.Odbc", info)
        End Sub

        Public Function CreateDataAdapter(ByVal tableName As String) As IDbDataAdapter
            Return InternalCreateDataAdapter(tableName)
        End Function
    End Class
End Class
