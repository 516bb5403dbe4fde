''' <summary>
''' A caller of GenericAdapter: writes a small fixed table into a SQLite file in the folder given
''' as the argument, through the ODBC provider and the SQLite3 driver, then prints the table
''' names, the rows and their count.
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("Usage: dotnet run --project example -- <folder>")
            Return 2
        End If
        DbProviderFactories.RegisterFactory("System.Data.Odbc", OdbcFactory.Instance)
        Dim info As New ConnectionStringInfo
        info.DataSource = "{FilePath}/example.db"
        info.AddConnectionProperty("Driver", "SQLite3")
        info.AddConnectionProperty("Database", "{FilePath}/example.db")
        info.DataBaseFilePath = Path.GetFullPath(args(0))
        Dim adapter As New GenericAdapter.GenericAdapter("System.Data.Odbc", info)

        For Each statement As String In {"DROP TABLE IF EXISTS fruit", "CREATE TABLE fruit (name TEXT, amount INTEGER)",
                                         "INSERT INTO fruit VALUES ('apple', 3), ('pear', 5), ('plum', 8)"}
            If adapter.ExecuteQueryCommands(statement) Is Nothing Then
                Console.Error.WriteLine("Cannot write example.db in " & info.DataBaseFilePath)
                Return 1
            End If
        Next

        Console.WriteLine("Tables:")
        For Each row As DataRow In adapter.GetTableNames().Rows
            Console.WriteLine("  " & row(GenericAdapter.GenericAdapter.TableNamesSchema.ColumnName))
        Next
        Console.WriteLine("Rows of fruit:")
        For Each row As DataRow In adapter.ExecuteTableCommand("fruit").Rows
            Console.WriteLine("  " & String.Join(", ", row.ItemArray))
        Next
        Console.WriteLine("Count: " & adapter.ExecuteScalar("SELECT COUNT(*) FROM fruit"))
        Return 0
    End Function
End Module
