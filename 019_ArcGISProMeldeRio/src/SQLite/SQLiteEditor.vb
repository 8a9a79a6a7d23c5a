' Static helpers that run SQL against an SQLite database file named by path, opening a fresh
' connection for every call and closing it before returning. The connection factories build the
' connection strings, and every command, multi-command and query method starts from one of them.
' Writes run inside a transaction unless a caller opts out, and a failure rolls everything back
' before the exception is rethrown. Queries return a filled DataTable. The async members only push
' the matching blocking method onto the thread pool, so they share its rules.
Imports System.Data.Common
Imports System.Data.SQLite

Namespace SQLite
Public Class SQLiteEditor

#Region "SQLite Connections"

    ''' <summary>
    ''' Each pair of backslashes in the path is doubled again before it goes into the connection
    ''' string. The string also pins SQLite version 3 and passes a zero connect timeout.
    ''' </summary>
    Public Shared Function GetSQLiteConnection(ByVal databasePath As String) As SQLiteConnection
        Return New SQLiteConnection(String.Format("Data Source={0};Version=3;Connect Timeout=0", databasePath.Replace("\\", "\\\\")))
    End Function

    ''' <summary>
    ''' This is the same string as GetSQLiteConnection plus Foreign_keys=1, which turns on foreign
    ''' key enforcement for this connection only. Other connections to the same file are not
    ''' affected.
    ''' </summary>
    Public Shared Function GetSQLiteConnectionForeignKeys(ByVal databasePath As String) As SQLiteConnection
        Return New SQLiteConnection(String.Format("Data Source={0};Version=3;Connect Timeout=0;Foreign_keys=1", databasePath.Replace("\\", "\\\\")))
    End Function

    ''' <summary>
    ''' Opens the file read-only, so write statements sent through this connection fail instead of
    ''' changing the database.
    ''' </summary>
    Public Shared Function GetSQLiteConnectionReadOnly(ByVal databasePath As String) As SQLiteConnection
        Return New SQLiteConnection(String.Format("Data Source={0};Version=3;Connect Timeout=0;Read Only=True", databasePath.Replace("\\", "\\\\")))
    End Function

#End Region

#Region "SQLite Commands"

    ''' <summary>
    ''' Runs one unparameterised statement. By default it is wrapped in a transaction, committed on
    ''' success and rolled back on any exception, and the exception is then rethrown. With
    ''' noTransaction True the statement runs in autocommit mode, so nothing can be rolled back.
    ''' </summary>
    Public Shared Sub ExecuteCommand(ByVal queryString As String, ByVal databasePath As String, Optional noTransaction As Boolean = False)
        Dim connection As SQLiteConnection = GetSQLiteConnection(databasePath)
        Dim command As SQLiteCommand = New SQLiteCommand(queryString, connection)

        Try
            connection.Open()

            If Not noTransaction Then
                command.Transaction = connection.BeginTransaction()
            End If

            command.ExecuteNonQuery()

            If Not noTransaction Then
                command.Transaction.Commit()
            End If
        Catch
            ' The Transaction check covers failures that happen before BeginTransaction, such as
            ' Open throwing. In that case there is nothing to roll back.
            If command IsNot Nothing AndAlso Not noTransaction AndAlso command.Transaction IsNot Nothing Then
                command.Transaction.Rollback()
            End If

            Throw
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If

            If connection IsNot Nothing Then
                connection.Close()
                connection.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' This is the parameterised form of ExecuteCommand. useForeignKeys chooses the connection that
    ''' enforces foreign keys, so constraint violations surface as exceptions and trigger the
    ''' rollback.
    ''' </summary>
    Public Shared Sub ExecuteCommand(ByVal queryString As String, ByVal queryParameters As Dictionary(Of String, Object), ByVal databasePath As String, Optional noTransaction As Boolean = False, Optional useForeignKeys As Boolean = False)
        Dim connection As SQLiteConnection = If(useForeignKeys, GetSQLiteConnectionForeignKeys(databasePath), GetSQLiteConnection(databasePath))
        Dim command As SQLiteCommand = New SQLiteCommand(queryString, connection)

        Try
            connection.Open()

            If Not noTransaction Then
                command.Transaction = connection.BeginTransaction()
            End If

            ' Each key must match a parameter name used in queryString. An empty dictionary adds
            ' nothing, which only works if the SQL has no parameters.
            For Each keyParamPair As KeyValuePair(Of String, Object) In queryParameters
                command.Parameters.AddWithValue(keyParamPair.Key, keyParamPair.Value)
            Next

            command.ExecuteNonQuery()

            If Not noTransaction Then
                command.Transaction.Commit()
            End If
        Catch
            If command IsNot Nothing AndAlso Not noTransaction AndAlso command.Transaction IsNot Nothing Then
                command.Transaction.Rollback()
            End If

            Throw
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If

            If connection IsNot Nothing Then
                connection.Close()
                connection.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs one SQL text once for each parameter set, all on one connection and by default in one
    ''' transaction. For example, three dictionaries give three executions, and if the third fails
    ''' the first two are rolled back as well. An empty list opens the connection and commits
    ''' without executing anything.
    ''' </summary>
    Public Shared Sub ExecuteMultiCommand(ByVal queryString As String, ByVal listOfQueryParameters As List(Of Dictionary(Of String, Object)), ByVal databasePath As String, Optional noTransaction As Boolean = False, Optional useForeignKeys As Boolean = False)
        Dim connection As SQLiteConnection = If(useForeignKeys, GetSQLiteConnectionForeignKeys(databasePath), GetSQLiteConnection(databasePath))
        Dim command As SQLiteCommand = New SQLiteCommand(queryString, connection)

        Try
            connection.Open()

            If Not noTransaction Then
                command.Transaction = connection.BeginTransaction()
            End If

            For Each queryParameters As Dictionary(Of String, Object) In listOfQueryParameters
                ' Clearing first stops values from the previous dictionary from carrying over into
                ' a set that lacks those keys.
                command.Parameters.Clear()

                For Each keyParamPair As KeyValuePair(Of String, Object) In queryParameters
                    command.Parameters.AddWithValue(keyParamPair.Key, keyParamPair.Value)
                Next

                command.ExecuteNonQuery()
            Next

            If Not noTransaction Then
                command.Transaction.Commit()
            End If
        Catch
            If command IsNot Nothing AndAlso Not noTransaction AndAlso command.Transaction IsNot Nothing Then
                command.Transaction.Rollback()
            End If

            Throw
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If

            If connection IsNot Nothing Then
                connection.Close()
                connection.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs several plain statements in order inside one transaction that is always used. If any
    ''' statement throws, Commit is never reached, the transaction is disposed uncommitted, and none
    ''' of the statements take effect.
    ''' </summary>
    Public Shared Sub ExecuteMultiCommand(ByVal queryStrings As List(Of String), ByVal databasePath As String)
        Using connection As SQLiteConnection = GetSQLiteConnection(databasePath)
            connection.Open()

            Using transaction As SQLiteTransaction = connection.BeginTransaction
                For Each queryString As String In queryStrings
                    ' The command gets no connection in its constructor. It is tied to the open
                    ' connection only through the transaction assigned on the next line.
                    Using command As SQLiteCommand = New SQLiteCommand(queryString)
                        command.Transaction = transaction
                        command.ExecuteNonQuery()
                    End Using
                Next

                transaction.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Pairs queryStrings(i) with listOfQueryParameters(i) by position, so the second list needs at
    ''' least as many entries as the first. A shorter list throws from the indexer and rolls back
    ''' the batch, and extra entries are ignored. For example, statements {A, B} with parameters
    ''' {dict, Nothing} run A with dict and B with no parameters.
    ''' </summary>
    Public Shared Sub ExecuteMultiCommand(ByVal queryStrings As List(Of String), ByVal listOfQueryParameters As List(Of Dictionary(Of String, Object)), ByVal databasePath As String)
        Using connection As SQLiteConnection = GetSQLiteConnection(databasePath)
            connection.Open()

            Using transaction As SQLiteTransaction = connection.BeginTransaction
                For i As Integer = 0 To queryStrings.Count - 1
                    Dim queryString As String = queryStrings(i)

                    Using command As SQLiteCommand = New SQLiteCommand(queryString)
                        command.Transaction = transaction

                        Dim queryParameters As Dictionary(Of String, Object) = listOfQueryParameters(i)

                        ' A Nothing entry marks a statement that takes no parameters.
                        If queryParameters IsNot Nothing Then

                            For Each keyParamPair As KeyValuePair(Of String, Object) In queryParameters
                                command.Parameters.AddWithValue(keyParamPair.Key, keyParamPair.Value)
                            Next

                        End If

                        command.ExecuteNonQuery()
                    End Using
                Next

                transaction.Commit()
            End Using
        End Using
    End Sub

#End Region

#Region "SQLite Queries"

    ''' <summary>
    ''' When fixDateTime is True, FixDateTimeValues first rewrites date/time columns across the
    ''' whole database and commits that change on its own connection. The query is run only after
    ''' that, so the rewrite stays even if the query later fails.
    ''' </summary>
    Public Shared Function ExecuteQuery(ByVal queryString As String, ByVal databasePath As String, Optional ByVal fixDateTime As Boolean = False) As DataTable
        If fixDateTime Then FixDateTimeValues(databasePath)

        Using connection As SQLiteConnection = GetSQLiteConnection(databasePath)
            connection.Open()

            Using command As SQLiteCommand = New SQLiteCommand(queryString, connection)
                Using adapter As SQLiteDataAdapter = New SQLiteDataAdapter(command)
                    Dim dataTable As DataTable = New DataTable()
                    ' Fill runs the query and builds the table's columns from the result set. A
                    ' query with no rows still yields those columns.
                    adapter.Fill(dataTable)

                    Return dataTable
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' This works like the plain ExecuteQuery, but parameters are bound before the adapter is
    ''' created. The command, adapter and connection are disposed in Finally.
    ''' </summary>
    Public Shared Function ExecuteQuery(ByVal queryString As String, ByVal queryParameters As Dictionary(Of String, Object), ByVal databasePath As String, Optional ByVal fixDateTime As Boolean = False) As DataTable
        If fixDateTime Then FixDateTimeValues(databasePath)

        Dim connection As SQLiteConnection = GetSQLiteConnection(databasePath)
        Dim command As SQLiteCommand = New SQLiteCommand(queryString, connection)
        Dim adapter As SQLiteDataAdapter = Nothing

        Try
            connection.Open()

            For Each keyParamPair As KeyValuePair(Of String, Object) In queryParameters
                command.Parameters.AddWithValue(keyParamPair.Key, keyParamPair.Value)
            Next

            Dim dataTable As DataTable = New DataTable()
            adapter = New SQLiteDataAdapter(command)
            adapter.Fill(dataTable)

            Return dataTable
        Catch
            Throw
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If

            If adapter IsNot Nothing Then
                adapter.Dispose()
            End If

            If connection IsNot Nothing Then
                connection.Close()
                connection.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the read-only connection, so a statement that tries to write raises an exception
    ''' instead of changing the file.
    ''' </summary>
    Public Shared Function ExecuteReadOnlyQuery(ByVal queryString As String, ByVal databasePath As String) As DataTable
        Dim connection As SQLiteConnection = GetSQLiteConnectionReadOnly(databasePath)
        Dim command As SQLiteCommand = New SQLiteCommand(queryString, connection)
        Dim adapter As SQLiteDataAdapter = Nothing

        Try
            connection.Open()

            Dim dataTable As DataTable = New DataTable()
            adapter = New SQLiteDataAdapter(command)
            adapter.Fill(dataTable)

            Return dataTable
        Catch
            Throw
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If

            If adapter IsNot Nothing Then
                adapter.Dispose()
            End If

            If connection IsNot Nothing Then
                connection.Close()
                connection.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The parameterised read-only query. GetListOfColumnNamesInTable and GetListOfTableNames call
    ''' it with an empty dictionary.
    ''' </summary>
    Public Shared Function ExecuteReadOnlyQuery(ByVal queryString As String, ByVal queryParameters As Dictionary(Of String, Object), ByVal databasePath As String) As DataTable
        Dim connection As SQLiteConnection = GetSQLiteConnectionReadOnly(databasePath)
        Dim command As SQLiteCommand = New SQLiteCommand(queryString, connection)
        Dim adapter As SQLiteDataAdapter = Nothing

        Try
            connection.Open()

            For Each keyParamPair As KeyValuePair(Of String, Object) In queryParameters
                command.Parameters.AddWithValue(keyParamPair.Key, keyParamPair.Value)
            Next

            Dim dataTable As DataTable = New DataTable()
            adapter = New SQLiteDataAdapter(command)
            adapter.Fill(dataTable)

            Return dataTable
        Catch
            Throw
        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If

            If adapter IsNot Nothing Then
                adapter.Dispose()
            End If

            If connection IsNot Nothing Then
                connection.Close()
                connection.Dispose()
            End If
        End Try
    End Function

#End Region

#Region "Utilities"

    ''' <summary>
    ''' Wraps a name in double quotes and doubles any quote inside it. For example, my"tab becomes
    ''' "my""tab", so the name cannot end the identifier early when it is concatenated into SQL.
    ''' </summary>
    Private Shared Function QuoteIdentifier(ByVal name As String) As String
        Return """" & name.Replace("""", """""") & """"
    End Function

    ''' <summary>
    ''' Reads column metadata for the whole database. In every column whose declared type is date,
    ''' datetime or contains "time", it sets the column to NULL where the value is an empty token or
    ''' 0. All updates share one transaction, so a single failure leaves every table unchanged.
    ''' </summary>
    Private Shared Sub FixDateTimeValues(ByVal databasePath As String)
        Using connection As SQLiteConnection = GetSQLiteConnection(databasePath)
            connection.Open()

            Using transaction As SQLiteTransaction = connection.BeginTransaction
                Dim dataTable As DataTable = connection.GetSchema("Columns")

                For Each dr As DataRow In dataTable.Rows
                    ' After lowercasing, the Contains("time") test already catches datetime and
                    ' also catches types such as timestamp. Only date needs its own equality
                    ' check.
                    If dr("DATA_TYPE").ToString.ToLower <> "datetime" AndAlso dr("DATA_TYPE").ToString.ToLower <> "date" AndAlso Not dr("DATA_TYPE").ToString.ToLower.Contains("time") Then
                        Continue For
                    End If

                    ' Table and column names come from the schema, not from SQL syntax, so they
                    ' are quoted before being concatenated into the UPDATE.
                    Dim tableName As String = QuoteIdentifier(dr("TABLE_NAME").ToString)
                    Dim columnName As String = QuoteIdentifier(dr("COLUMN_NAME").ToString)

                    Using command As SQLiteCommand = New SQLiteCommand("UPDATE " & tableName & " SET " & columnName & " = null WHERE " & columnName & " = """" OR " & columnName & " = 0;", connection, transaction)
                        command.ExecuteNonQuery()
                    End Using
                Next

                transaction.Commit()
            End Using
        End Using
    End Sub

    Public Shared Function GetListOfColumnNamesInTable(ByVal tableName As String, ByVal databasePath As String) As List(Of String)
        Dim dataTable As DataTable = ExecuteReadOnlyQuery("PRAGMA table_info(" & QuoteIdentifier(tableName) & ");", New Dictionary(Of String, Object), databasePath)
        Return dataTable.Rows.OfType(Of DataRow).Select(Function(dataRow) dataRow("name").ToString).ToList
    End Function

    Public Shared Function GetListOfTableNames(ByVal databasePath As String) As List(Of String)
        ' sqlite_master lists every table, including SQLite's internal ones such as
        ' sqlite_sequence when they exist. Views and indexes are left out by the type filter.
        Dim dataTable As DataTable = ExecuteReadOnlyQuery("SELECT * FROM sqlite_master WHERE type='table';", New Dictionary(Of String, Object), databasePath)
        Return dataTable.Rows.OfType(Of DataRow).Select(Function(dataRow) dataRow("name").ToString).ToList
    End Function

    ''' <summary>
    ''' DebuggerHidden keeps the debugger from stepping into this method, where a failed lock
    ''' attempt is expected.
    ''' </summary>
    <System.Diagnostics.DebuggerHidden>
    Public Shared Function IsDatabaseLocked(ByVal databasePath As String) As Boolean
        Using connection As SQLiteConnection = GetSQLiteConnection(databasePath)
            ' All timeouts are zero so that the lock attempt fails at once instead of waiting for
            ' another writer to finish.
            connection.BusyTimeout = 0
            connection.DefaultTimeout = 0
            connection.Open()

            Using command = connection.CreateCommand
                command.CommandTimeout = 0
                ' BEGIN IMMEDIATE takes the write lock straight away and the ROLLBACK releases it
                ' again. Success therefore means no other connection holds that lock, and nothing
                ' in the database is changed.
                command.CommandText = "PRAGMA busy_timeout = 0;BEGIN IMMEDIATE TRANSACTION;ROLLBACK TRANSACTION;"

                Try
                    command.ExecuteNonQuery()

                    Return False
                Catch ex As Exception
                    Return True
                End Try
            End Using
        End Using
    End Function

#End Region

#Region "Async"

    ''' <summary>
    ''' Runs the blocking parameterised ExecuteCommand on the thread pool with its defaults: a
    ''' transaction and no foreign key enforcement. Exceptions reach the caller through the awaited
    ''' task.
    ''' </summary>
    Public Shared Async Function ExecuteCommandAsync(ByVal queryString As String, ByVal queryParameters As Dictionary(Of String, Object), ByVal databasePath As String) As Task
        Await Task.Run(Sub()
                           ExecuteCommand(queryString, queryParameters, databasePath)
                       End Sub)
    End Function

    ''' <summary>
    ''' Offloads the single-SQL, many-parameter-set ExecuteMultiCommand with its defaults, so the
    ''' whole batch is still one transaction.
    ''' </summary>
    Public Shared Async Function ExecuteMultiCommandAsync(ByVal queryString As String, ByVal listOfQueryParameters As List(Of Dictionary(Of String, Object)), ByVal databasePath As String) As Task
        Await Task.Run(Sub()
                           ExecuteMultiCommand(queryString, listOfQueryParameters, databasePath)
                       End Sub)
    End Function

    ''' <summary>
    ''' Blocking query on the thread pool. fixDateTimeValues is passed through, so the database
    ''' rewrite also happens off the caller's thread.
    ''' </summary>
    Public Shared Async Function ExecuteQueryAsync(ByVal queryString As String, ByVal databasePath As String, Optional ByVal fixDateTimeValues As Boolean = False) As Task(Of DataTable)
        Return Await Task(Of DataTable).Run(Function() ExecuteQuery(queryString, databasePath, fixDateTimeValues))
    End Function

    Public Shared Async Function ExecuteQueryAsync(ByVal queryString As String, ByVal queryParameters As Dictionary(Of String, Object), ByVal databasePath As String, Optional ByVal fixDateTimeValues As Boolean = False) As Task(Of DataTable)
        Return Await Task(Of DataTable).Run(Function() ExecuteQuery(queryString, queryParameters, databasePath, fixDateTimeValues))
    End Function

    ''' <summary>
    ''' Unlike GetListOfColumnNamesInTable, this goes through ExecuteQueryAsync and so uses a
    ''' writable connection instead of a read-only one. The result is read from the same "name"
    ''' field.
    ''' </summary>
    Public Shared Async Function GetListOfColumnNamesInTableAsync(ByVal tableName As String, ByVal databasePath As String) As Task(Of List(Of String))
        Dim dataTable As DataTable = Await ExecuteQueryAsync("PRAGMA table_info(" & QuoteIdentifier(tableName) & ");", databasePath)
        Return dataTable.Rows.OfType(Of DataRow).Select(Function(dataRow) dataRow("name").ToString).ToList
    End Function

    ''' <summary>
    ''' Offloads the unparameterised ExecuteCommand. noTransaction is passed straight through.
    ''' </summary>
    Public Shared Async Function ExecuteCommandAsync(ByVal queryString As String, ByVal databasePath As String, Optional noTransaction As Boolean = False) As Task
        Await Task.Run(Sub()
                           ExecuteCommand(queryString, databasePath, noTransaction)
                       End Sub)
    End Function

#End Region


End Class
End Namespace
