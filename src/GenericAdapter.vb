' Runs database work through a DbProviderFactory chosen by its invariant name, so the same code
' serves whichever provider is named. Setting DBAdapterFactoryName resolves the factory.
' SetConnectionString then turns a ConnectionStringInfo into the stored connection string through
' that factory's builder, so the name must be set first. Each query, scalar, stored-procedure and
' table call creates its own connection from the stored string and disposes it before returning.
' Failures do not escape to the caller: the calls return Nothing or False, and most of them keep
' the exception message in _connError.
Option Explicit On 

Imports System.Data
Imports System.Data.Common

Public Class GenericAdapter


#Region " Nested Structure "
    ''' <summary>
    ''' Names used by GetTableNames for its result: the table is called "Schema" and its single
    ''' column "TableName".
    ''' </summary>
    Public Class TableNamesSchema

        Public Const TableName As String = "Schema"
        Public Const ColumnName As String = "TableName"
    End Class

    Public Shared DataTableNamesSchema As New TableNamesSchema
#End Region

#Region " Public Constants "
    Public Const FailedToSetConnection As String = "Failed to set connection string"
#End Region

#Region " Construction "
    ''' <summary>
    ''' Only the factory is resolved here. The connection string stays Nothing until
    ''' SetConnectionString succeeds, so the data calls fail until then.
    ''' </summary>
    Public Sub New(ByVal adapterFactoryName As String)
        DBAdapterFactoryName = adapterFactoryName
    End Sub

    Public Sub New(ByVal adapterFactoryName As String, ByVal connInfo As ConnectionStringInfo)
        If Not connInfo Is Nothing Then
            ' The factory must be resolved before SetConnectionString, because the string builder
            ' comes from it.
            DBAdapterFactoryName = adapterFactoryName
            ' A builder error does not surface itself; it shows up only as this ArgumentException
            ' with the FailedToSetConnection text.
            If Not SetConnectionString(connInfo) Then Throw New ArgumentException(FailedToSetConnection)
        Else
            Throw New ArgumentNullException("ConnectionStringInfo")
        End If
    End Sub
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Builds the same string as SetConnectionString but returns it without storing it and without
    ''' catching exceptions. Nothing input returns Nothing. The call also rewrites connInfo's
    ''' placeholders in place.
    ''' </summary>
    Public Function CreateConnectionString(ByVal connInfo As ConnectionStringInfo) As String
        Dim connectionString As String = Nothing
        Dim builder As DbConnectionStringBuilder = Nothing
        If Not connInfo Is Nothing Then
            connInfo.SetFilePathParameter()
            builder = _dbProviderFactory.CreateConnectionStringBuilder
            builder(ConnectionStringInfo.ProviderKey) = connInfo.ProviderName
            builder(ConnectionStringInfo.DataSourceKey) = connInfo.DataSource
            ' Each property becomes one more key=value pair after Provider and Data Source. For
            ' example, Properties {"Mode": "Read"} adds Mode=Read. Hashtable key order is not
            ' fixed, so the order of these pairs can vary.
            For Each key As String In connInfo.Properties.Keys
                builder.Add(key, connInfo.Properties(key))
            Next
            connectionString = builder.ToString
        End If
        Return connectionString
    End Function

    ''' <summary>
    ''' Returns False, leaving the stored string unchanged, when connInfo is Nothing or when any
    ''' step throws, for example when the provider's builder refuses a key.
    ''' </summary>
    Public Function SetConnectionString(ByVal connInfo As ConnectionStringInfo) As Boolean
        Dim ret As Boolean = False
        Dim builder As DbConnectionStringBuilder = Nothing
        Try
            If Not connInfo Is Nothing Then
                connInfo.SetFilePathParameter()
                builder = _dbProviderFactory.CreateConnectionStringBuilder
                builder(ConnectionStringInfo.ProviderKey) = connInfo.ProviderName
                builder(ConnectionStringInfo.DataSourceKey) = connInfo.DataSource
                For Each key As String In connInfo.Properties.Keys
                    builder.Add(key, connInfo.Properties(key))
                Next
                _connectionString = builder.ToString
                ret = True
            End If
        Catch ex As Exception
            ret = False
        End Try

        Return ret
    End Function


    ''' <summary>
    ''' Runs sqlQuery through ExecuteQueryCommands(commandText), trying again after a failure
    ''' until one try succeeds or failureRetryCount further tries have failed. Nothing when
    ''' every try failed.
    ''' </summary>
    Public Function ExecuteQueryCommands(ByVal sqlQuery As String, ByVal failureRetryCount As Integer) As DataTable
        Dim result As DataTable = ExecuteQueryCommands(sqlQuery)
        Dim retries As Integer = 0
        ' failureRetryCount is the number of extra tries: 2 allows at most three runs in all, and
        ' 0 or a negative number allows one. Each run opens a new connection.
        While result Is Nothing And retries < failureRetryCount
            retries += 1
            result = ExecuteQueryCommands(sqlQuery)
        End While
        Return result
    End Function

    ''' <summary>
    ''' Runs the stored procedure with the given parameters (Nothing: none). With the ODBC
    ''' provider the name is written in call syntax, e.g. "{call add_entry(?, ?)}".
    ''' </summary>
    ''' <returns>True when it ran, False on failure.</returns>
    Public Function ExecuteNonQueryStoredProcedure(ByVal storedProcedureName As String, ByVal parameters() As IDataParameter) As Boolean
        Dim ret As Boolean = False
        Dim objDBcmd As DbCommand = Nothing
        Try
            ' If the command cannot be created, the outer Catch handles it. The inner Finally is
            ' reached only once a command exists to dispose.
            objDBcmd = CreateCommand(CommandType.StoredProcedure, storedProcedureName)
            Try
                If Not parameters Is Nothing Then
                    ' A parameter that this provider's collection does not accept throws here, and
                    ' the call reports False.
                    For Each param As IDataParameter In parameters
                        objDBcmd.Parameters.Add(param)
                    Next
                End If
                objDBcmd.Connection.Open()
                objDBcmd.ExecuteNonQuery()
                ret = True
            Finally
                ' The connection is disposed whether or not execution succeeded, so no connection
                ' is left open after the call.
                objDBcmd.Connection.Dispose()
                objDBcmd.Dispose()
            End Try
        Catch ex As Exception
            ret = False
            _connError = ex.Message
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Retrieves an audit of the table names in the database.
    ''' </summary>
    ''' <returns>Datatable containing the audit info.</returns>
    Public Function GetTableNames() As DataTable
        Dim ConnectionObj As DbConnection = Nothing
        Dim DataAdapterObj As DbDataAdapter = Nothing
        Dim Names As Data.DataTable = Nothing
        Dim row As DataRow = Nothing
        Dim ds As DataSet = Nothing
        Try
            ConnectionObj = _dbProviderFactory.CreateConnection
            ConnectionObj.ConnectionString = _connectionString
            Try
                DataAdapterObj = _dbProviderFactory.CreateDataAdapter
                Try
                    ' The result has one untyped column, so each row holds just a name taken from
                    ' the provider's "Tables" schema collection.
                    Names = New DataTable(TableNamesSchema.TableName)
                    Names.Columns.Add(TableNamesSchema.ColumnName)
                    ds = New DataSet
                    Try
                        'Open connection and fetch system data table from db to get list of application tables
                        ConnectionObj.Open()

                        'Get system table names
                        Dim SystemTableNames As Data.DataTable = ConnectionObj.GetSchema("Tables")

                        'Evaluate and process the names.
                        If Not SystemTableNames Is Nothing Then
                            For Each DbRow As DataRow In SystemTableNames.Rows

                                row = Names.NewRow
                                ' A schema collection without a TABLE_NAME column throws here, and
                                ' the method then returns Nothing.
                                row(0) = DbRow("TABLE_NAME")
                                Names.Rows.Add(row)

                            Next
                        End If

                        ' Adding the table to a DataSet attaches it there. A caller must remove or
                        ' copy the returned table before adding it to another DataSet, which would
                        ' otherwise throw.
                        ds.Tables.Add(Names)

                    Catch genEx As Exception
                        ' Any failure while reading the schema discards the partly built list, so
                        ' the caller gets Nothing rather than an incomplete one.
                        Names = Nothing
                        ConnectionObj.Close()
                        DataAdapterObj.Dispose()
                    End Try
                Catch adapterException As Exception
                    DataAdapterObj.Dispose()
                    ConnectionObj.Dispose()
                    Names = Nothing
                Finally
                    DataAdapterObj.Dispose()
                End Try
            Catch dbCreationException As Exception
                Names = Nothing
                ConnectionObj.Dispose()
            End Try
        Catch exs As Exception
            Names = Nothing
        Finally
            ' The outermost Finally disposes the connection on every path.
            ConnectionObj.Dispose()
        End Try
        Return Names

    End Function


    ''' <summary>
    ''' Opens and closes a connection of the factory on connString. The adapter's own connection
    ''' string stays as it was.
    ''' </summary>
    ''' <returns>True when the connection opened, False otherwise.</returns>
    Public Function ConnectionPing(ByVal connString As String) As Boolean
        Dim ret As Boolean = False
        Dim objDBcnn As DbConnection = Nothing
        Try
            objDBcnn = _dbProviderFactory.CreateConnection
            Try
                ' A badly formed connString throws on assignment. That case, like a failed Open,
                ' returns False with the message kept.
                objDBcnn.ConnectionString = connString
                objDBcnn.Open()
                objDBcnn.Close()
                ret = True
            Finally
                objDBcnn.Dispose()
            End Try
        Catch ex As Exception
            ret = False
            _connError = ex.Message
        End Try
        Return ret
    End Function


    ''' <summary>
    ''' Uses the stored string. Before a successful SetConnectionString it is Nothing, Open throws,
    ''' and the result is False.
    ''' </summary>
    Public Function ConnectionPing() As Boolean
        Return ConnectionPing(_connectionString)
    End Function

    ''' <summary>
    ''' Runs commandText as text and keeps the provider's column types, as
    ''' ExecuteTableCommand(tableName) does. A statement that returns no rows gives an empty table.
    ''' </summary>
    ''' <returns>The rows, or Nothing on failure.</returns>
    Public Function ExecuteQueryCommands(ByVal commandText As String) As DataTable
        Dim DBDataTable As DataTable = New DataTable
        Dim objDBcmd As DbCommand = Nothing
        Dim dtadapter As DbDataAdapter = Nothing
        Try
            objDBcmd = CreateCommand(CommandType.Text, commandText)
            Try
                dtadapter = _dbProviderFactory.CreateDataAdapter
                dtadapter.SelectCommand = objDBcmd
                ' Fill opens the closed connection and closes it again itself.
                dtadapter.Fill(DBDataTable)
            Finally
                If Not dtadapter Is Nothing Then dtadapter.Dispose()
                objDBcmd.Connection.Dispose()
                objDBcmd.Dispose()
            End Try
        Catch ex As Exception
            ' A table partly filled before the error is dropped, so the caller sees Nothing and
            ' not partial rows.
            DBDataTable = Nothing
            _connError = ex.Message
        End Try
        Return DBDataTable
    End Function

    ''' <summary>
    ''' Returns the first column of the first row of commandText's result, or Nothing on failure.
    ''' </summary>
    Public Function ExecuteScalar(ByVal commandText As String) As Object
        Dim result As Object = Nothing
        Dim objDBcmd As DbCommand = Nothing
        Try
            objDBcmd = CreateCommand(CommandType.Text, commandText)
            Try
                objDBcmd.Connection.Open()
                ' With no rows, ExecuteScalar gives Nothing, which looks the same as a failure. A
                ' database NULL comes back as DBNull.Value.
                result = objDBcmd.ExecuteScalar
            Finally
                objDBcmd.Connection.Dispose()
                objDBcmd.Dispose()
            End Try
        Catch ex As Exception
            result = Nothing
            _connError = ex.Message
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Unlike the adapter-based overload, every column here is added without a type and filled with
    ''' each value's ToString, so a DBNull becomes "". At most maxRecordCount rows are read.
    ''' </summary>
    Public Function ExecuteTableCommand(ByVal tableName As String, ByVal maxRecordCount As Integer) As DataTable
        Dim ColumnCount As Integer
        Dim DBDataTable As DataTable = Nothing
        Dim objDBcnn As DbConnection = Nothing
        Dim objDBcmd As DbCommand = Nothing
        Dim countPtr As Integer
        Dim objDBdataReader As DbDataReader
        Dim edittedRow As DataRow
        Try
            DBDataTable = New DataTable
            DBDataTable.TableName = tableName
            Try
                objDBcnn = _dbProviderFactory.CreateConnection
                objDBcnn.ConnectionString = _connectionString
                Try
                    objDBcmd = _dbProviderFactory.CreateCommand
                    objDBcmd.Connection = objDBcnn
                    objDBcmd.CommandType = CommandType.Text
                    ' EscapeTableName keeps the name inside one bracketed identifier. For example,
                    ' "Sales]X" becomes "Select * From [Sales]]X]".
                    objDBcmd.CommandText = (String.Format("Select * From [{0}]", EscapeTableName(tableName)))

                    Try
                        Try
                            objDBcnn.Open()
                            objDBdataReader = objDBcmd.ExecuteReader

                            ColumnCount = objDBdataReader.FieldCount()

                            For countPtr = 0 To (ColumnCount - 1)
                                DBDataTable.Columns.Add(objDBdataReader.GetName(countPtr))
                            Next

                            While objDBdataReader.Read()
                                ' Worked case: with maxRecordCount 2 and five rows, rows one and
                                ' two are added. The third Read finds Count = 2, which is not
                                ' below 2, so the loop exits. A value of 0 or less yields only the
                                ' columns.
                                If DBDataTable.Rows.Count < maxRecordCount Then
                                    edittedRow = DBDataTable.NewRow()
                                    For countPtr = 0 To (ColumnCount - 1)
                                        edittedRow(countPtr) = objDBdataReader.Item(countPtr).ToString
                                    Next
                                    DBDataTable.Rows.Add(edittedRow)
                                Else : Exit While
                                End If
                            End While

                            objDBdataReader.Close()
                            objDBcnn.Close()

                        Catch ex2 As Exception
                            ' Any error while opening or reading gives Nothing. The Finally blocks
                            ' below still dispose the command and then the connection.
                            DBDataTable = Nothing
                            _connError = ex2.Message
                        End Try
                    Catch exExecute As Exception
                        DBDataTable = Nothing
                        _connError = exExecute.Message
                    Finally
                        objDBcmd.Dispose()
                    End Try

                Catch ex3 As Exception
                    DBDataTable = Nothing
                    _connError = ex3.Message
                End Try

            Catch ex4 As Exception
                DBDataTable = Nothing
                _connError = ex4.Message
            Finally
                objDBcnn.Dispose()
            End Try

        Catch ex5 As Exception
            DBDataTable = Nothing
        End Try

        Return DBDataTable

    End Function

    ''' <summary>
    ''' Reads the whole table with Fill, so the columns keep the provider's types and there is no
    ''' row limit.
    ''' </summary>
    Public Function ExecuteTableCommand(ByVal tableName As String) As DataTable
        Dim DBDataTable As DataTable = Nothing
        Dim objDBcnn As DbConnection = Nothing
        Dim objDBcmd As DbCommand = Nothing
        Dim dtadapter As DbDataAdapter = Nothing
        Try
            DBDataTable = New DataTable
            Dim ds As DataSet = New DataSet
            Try
                objDBcnn = _dbProviderFactory.CreateConnection
                objDBcnn.ConnectionString = _connectionString
                Try
                    objDBcmd = _dbProviderFactory.CreateCommand
                    objDBcmd.Connection = objDBcnn
                    objDBcmd.CommandType = CommandType.Text
                    objDBcmd.CommandText = (String.Format("Select * From [{0}]", EscapeTableName(tableName)))

                    Try
                        dtadapter = _dbProviderFactory.CreateDataAdapter
                        Try
                            dtadapter.SelectCommand = objDBcmd
                            dtadapter.Fill(DBDataTable)
                            ' The name is set after Fill so that the table carries tableName.
                            ' Adding it to a DataSet attaches it there, as in GetTableNames.
                            DBDataTable.TableName = tableName
                            ds.Tables.Add(DBDataTable)
                        Catch ex As Exception
                            DBDataTable = Nothing
                            _connError = ex.Message
                        Finally
                            dtadapter.Dispose()
                        End Try

                    Catch exAdapter As Exception
                        DBDataTable = Nothing
                        _connError = exAdapter.Message
                    Finally
                        objDBcmd.Dispose()
                    End Try
                Catch exCmd As Exception
                    DBDataTable = Nothing
                    _connError = exCmd.Message
                End Try
            Catch exConn As Exception
                DBDataTable = Nothing
                _connError = exConn.Message
            Finally
                objDBcnn.Dispose()
            End Try
        Catch ex As Exception
            DBDataTable = Nothing
        End Try
        Return DBDataTable
    End Function

    ''' <summary>
    ''' Returns an adapter whose Select reads the whole table and whose Delete, Insert and Update
    ''' commands are generated from that Select by the factory's command builder.
    ''' </summary>
    Protected Function InternalCreateDataAdapter(ByVal tableName As String) As IDbDataAdapter
        Dim dbCon As DbConnection = _dbProviderFactory.CreateConnection
        Dim dBDataAdapter As DbDataAdapter = _dbProviderFactory.CreateDataAdapter
        Dim dBCommandBuilder As DbCommandBuilder = _dbProviderFactory.CreateCommandBuilder

        dbCon.ConnectionString = _connectionString
        dBDataAdapter.SelectCommand = _dbProviderFactory.CreateCommand
        dBDataAdapter.SelectCommand.Connection = dbCon
        dBDataAdapter.SelectCommand.CommandText = String.Format("Select * From [{0}]", EscapeTableName(tableName))
        dBCommandBuilder.DataAdapter = dBDataAdapter
        Try
            ' Generating the commands needs the table's schema. For Update and Delete it also
            ' needs a primary key or unique column, and without one the generation throws and
            ' Nothing is returned.
            dbCon.Open()
            dBDataAdapter.DeleteCommand = dBCommandBuilder.GetDeleteCommand
            dBDataAdapter.InsertCommand = dBCommandBuilder.GetInsertCommand
            dBDataAdapter.UpdateCommand = dBCommandBuilder.GetUpdateCommand
            ' This maps the adapter's default source table "Table" to tableName, so Fill and
            ' Update on a DataSet work on a table with that name.
            dBDataAdapter.TableMappings.Add("Table", tableName)
        Catch ex2 As Exception
            dBDataAdapter = Nothing
            _connError = ex2.Message
        Finally
            ' The connection is closed again; the adapter's later Fill or Update calls open it as
            ' needed.
            dbCon.Close()
        End Try
        ' If opening or generating fails, Nothing is returned and the message is kept in _connError.
        Return dBDataAdapter

    End Function

    ''' <summary>
    ''' The same job as ConnectionPing(connString).
    ''' </summary>
    Public Function TestConnection(ByVal connString As String) As Boolean
        Return ConnectionPing(connString)
    End Function

#End Region

#Region " Private Methods "
    ''' <summary>
    ''' A command of the factory on a new, closed connection of its own with the adapter's
    ''' connection string.
    ''' </summary>
    Private Function CreateCommand(ByVal commandType As CommandType, ByVal commandText As String) As DbCommand
        Dim objDBcmd As DbCommand = _dbProviderFactory.CreateCommand
        objDBcmd.Connection = _dbProviderFactory.CreateConnection
        objDBcmd.Connection.ConnectionString = _connectionString
        objDBcmd.CommandType = commandType
        objDBcmd.CommandText = commandText
        ' The caller owns both the command and its connection and must dispose each, as the
        ' callers here do in their Finally blocks.
        Return objDBcmd
    End Function

    Private Shared Function EscapeTableName(ByVal tableName As String) As String
        If tableName Is Nothing Then Return tableName
        ' Doubling "]" lets a name containing "]" stay inside "[...]". A Nothing name is returned
        ' unchanged and formats as "[]".
        Return tableName.Replace("]", "]]")
    End Function
#End Region

#Region " Public instance properties "
    Public Property DBAdapterFactoryName() As String
        Get
            Return _dbAdapterFactoryName
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Throw New ArgumentNullException("DBAdapterFactoryName")
            _dbAdapterFactoryName = Value
            ' DbProviderFactories.GetFactory throws an ArgumentException for an invariant name
            ' that is not registered. Changing the name later keeps a connection string built with
            ' the previous factory.
            _dbProviderFactory = System.Data.Common.DbProviderFactories.GetFactory(_dbAdapterFactoryName)
        End Set
    End Property

#End Region

#Region " Private instance members "
    Private _dbAdapterFactoryName As String = vbNullString
    Private _dbProviderFactory As System.Data.Common.DbProviderFactory = Nothing
    ''' <summary>
    ''' Set only by a successful SetConnectionString. Every command and connection created here
    ''' copies it.
    ''' </summary>
    Private _connectionString As String = vbNullString
    ''' <summary>
    ''' Holds the message of the latest recorded failure. A later success does not clear it.
    ''' </summary>
    Private _connError As String = vbNullString

#End Region

End Class
