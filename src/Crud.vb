' Builds insert, select, update and delete SQL from table and field names, and runs it on one
' SQLite connection with parameter values supplied row by row. Public Crud methods build a
' statement with SqlQueryBuilder, create parameter objects whose prefixes match the placeholders,
' split the value rows into batches, and hand each batch to ExecuteWithMutex or
' QueryDataTableWithMutex. Those can hold a named mutex around executeCore or read. executeCore
' and read run the work inside one transaction and return a CommandResult per row or a single
' DataTable. SQLite failures are rethrown as SQLiteException with the SQL text appended, and SQL
' logic errors are also recorded in the instance's error list.
Option Explicit On
Option Infer Off

Imports System.Data.SQLite
Imports System.Linq
Imports System.Text

''' <summary>
''' Describes one failure by pairing a short category and a hint with the exception that caused it;
''' Crud creates these only for SQL logic errors, and callers read them through GetErrors.
''' </summary>
Public Class CrudError
    Public ReadOnly Property concatenatedError() As String
        Get
            ' Joins the type, the message and the stored exception's text with commas, whichever
            ' constructor built this object.
            Return String.Format("{0},{1},SQLite underlying error={2}", Me.errorType, Me.errorMessage, _sqliteError.Message)
        End Get
    End Property

    Public ReadOnly Property errorType() As String
        Get
            Return AsString(_errorType)
        End Get
    End Property

    Public ReadOnly Property errorMessage() As String
        Get
            Return AsString(_errorMessage)
        End Get
    End Property

    Public ReadOnly Property sqliteError() As SQLiteException
        Get
            ' When built from a non-SQLite exception through the second constructor, this returns
            ' Nothing.
            Return TryCast(_sqliteError, SQLiteException)
        End Get
    End Property

    Private ReadOnly _errorType As String
    Private ReadOnly _errorMessage As String
    ''' <summary>
    ''' Typed as Exception rather than SQLiteException so that the second constructor can keep any
    ''' exception; sqliteError narrows it back with TryCast.
    ''' </summary>
    Private ReadOnly _sqliteError As Exception

    Public Sub New(errorType As String, errorMessage As String, sqliteError As SQLiteException)
        _errorType = errorType
        _errorMessage = errorMessage
        _sqliteError = sqliteError
    End Sub

    ''' <summary>
    ''' Classifies by message text only: when neither test matches, both type and message stay
    ''' Nothing, and in the "wrong number of arguments" case the message stays Nothing.
    ''' </summary>
    Public Sub New(anyException As Exception)
        _sqliteError = anyException
        If anyException.Message.StartsWith("SQL logic error") Then
            _errorType = "SQL logic error"
            _errorMessage = "check for incorrect table or column names in the SQL string"
        ElseIf anyException.Message Like "wrong number of arguments*" Then
            _errorType = "wrong number of arguments"
        End If
    End Sub
End Class

''' <summary>
''' Holds the outcome of one ExecuteNonQuery call; executeCore produces one per parameter row, or a
''' single one when no rows are supplied.
''' </summary>
Public Class CommandResult
    Public Sub New()
        numRowsAffected = 0
        ' Stays -1 when executeCore runs a statement without parameter rows, because that branch
        ' never reads the last insert row id.
        lastInsertRowId = -1
    End Sub

    Public Property numRowsAffected As Integer

    Public Property lastInsertRowId As Integer
End Class

Public Class Crud
    ''' <summary>
    ''' Shared by every command and query on this instance; each call begins its own transaction on
    ''' it, and it is Nothing after disconnectFromDatabase.
    ''' </summary>
    Protected _connection As SQLiteConnection
    ''' <summary>
    ''' Entries accumulate for the life of the instance; nothing here removes them.
    ''' </summary>
    Protected _errors As New List(Of CrudError)

    Public Sub New(libraryDatabaseName As String, Optional companyNumber As Integer? = Nothing)
        _connection = New DatabaseAccess(libraryDatabaseName, companyNumber).connection
    End Sub

    ''' <summary>
    ''' After this call the instance cannot run further commands, because executeCore and read begin
    ''' transactions on _connection without checking for Nothing. A second call finds Nothing and
    ''' does nothing.
    ''' </summary>
    Public Sub disconnectFromDatabase()
        If _connection IsNot Nothing Then
            If _connection.State = ConnectionState.Open Then
                _connection.Close()
            End If
            _connection = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns the field's own list, so changes the caller makes to it are seen by this instance.
    ''' </summary>
    Friend Function GetErrors() As List(Of CrudError)
        Return _errors
    End Function

    Public Function deleteRecords(tableName As String, whereFieldNames As List(Of String), whereValues As List(Of List(Of Object)), Optional mutexName As String = Nothing) As List(Of CommandResult)
        ' When Any(whereValues) is false, BuildWhereClause adds no where clause, so the delete has
        ' no filter and removes every row.
        Dim sqlString As String = SqlQueryBuilder.BuildDeleteStatement(tableName, whereFieldNames, whereValues)
        ' The parameter names must use the same prefix that BuildWhereClause puts into the where
        ' clause.
        Dim whereSqliteParameterList As List(Of SQLiteParameter) = SqlQueryBuilder.CreateParameters(whereFieldNames, sqliteParamCharacter)
        ' Each row of whereValues supplies the where values in field-name order, and the delete
        ' runs once per row.
        Return executeBatches(sqlString, whereSqliteParameterList, whereValues, mutexName)
    End Function

    ''' <summary>
    ''' Each batch goes to ExecuteWithMutex separately and so gets its own transaction. If the third
    ''' batch fails, the first two are already committed and the exception ends the loop. Results
    ''' keep the order of the input rows.
    ''' </summary>
    Private Function executeBatches(ByRef sqlString As String, ByRef sqliteParameterList As List(Of SQLiteParameter), ByRef sqliteParams As List(Of List(Of Object)), ByRef mutexName As String) As List(Of CommandResult)
        Dim results As New List(Of CommandResult)
        Dim batches As List(Of List(Of List(Of Object))) = SplitIntoBatches(Of Object)(sqliteParams, LighterSettings.crudBatchSize)

        For Each batch As List(Of List(Of Object)) In batches
            Dim partialResults As List(Of CommandResult) = ExecuteWithMutex(sqlString, sqliteParameterList, batch, mutexName)
            results.AddRange(partialResults)
        Next

        Return results
    End Function

    ''' <summary>
    ''' With a name, the Mutex is a named system-wide mutex, so any thread or process that uses the
    ''' same name waits its turn around the database work; with Nothing, no locking is done.
    ''' </summary>
    Friend Function ExecuteWithMutex(sqlString As String, ByRef sqliteParameterList As List(Of SQLiteParameter), ByRef sqliteParams As List(Of List(Of Object)), mutexName As String) As List(Of CommandResult)
        Dim commandResults As New List(Of CommandResult)
        If mutexName IsNot Nothing Then
            Using namedMutex As New Threading.Mutex(False, mutexName)
                ' Blocks until the mutex is free. The Finally releases it even when executeCore
                ' throws, and Using then disposes the handle. If a previous owner ended without
                ' releasing it, WaitOne raises AbandonedMutexException.
                namedMutex.WaitOne()
                Try
                    commandResults = executeCore(sqlString, sqliteParameterList, sqliteParams)
                Finally
                    namedMutex.ReleaseMutex()
                End Try
            End Using
        Else
            commandResults = executeCore(sqlString, sqliteParameterList, sqliteParams)
        End If
        Return commandResults
    End Function

    ''' <summary>
    ''' Runs one batch in one transaction: the same command text is executed once per parameter row,
    ''' and the commit happens only after every row succeeds, so a failing row leaves none of the
    ''' batch's changes in place.
    ''' </summary>
    Private Function executeCore(sqlString As String, sqliteParameterList As List(Of SQLiteParameter), sqliteParams As List(Of List(Of Object))) As List(Of CommandResult)

        Dim commandResultList As New List(Of CommandResult)
        ' Replaced with an empty list so that the Any test and the row count appended to error
        ' messages also work when Nothing is passed.
        If sqliteParams Is Nothing Then
            sqliteParams = New List(Of List(Of Object))
        End If

        Try
            Using dbTransaction As SQLiteTransaction = _connection.BeginTransaction
                Using dbCmd As New SQLiteCommand(_connection)
                    dbCmd.CommandText = sqlString
                    If Any(sqliteParams) Then
                        ' These are the caller's parameter objects; only their values change
                        ' below, so one set serves every row.
                        For Each sqlp As SQLiteParameter In sqliteParameterList
                            dbCmd.Parameters.Add(sqlp)
                        Next

                        For Each paramList As List(Of Object) In sqliteParams
                            ' Values are bound by position, not by name: value i goes to the i-th
                            ' parameter added, so each row must list its values in the order of
                            ' sqliteParameterList. In a shorter row, a parameter that gets no
                            ' value keeps the value it had for the previous row.
                            For i As Integer = 0 To paramList.Count - 1
                                dbCmd.Parameters(i).Value = paramList(i)
                            Next
                            Dim result As New CommandResult
                            result.numRowsAffected = dbCmd.ExecuteNonQuery()
                            ' Read from the connection after each row; for a row that inserts
                            ' nothing, SQLite still reports the most recent insert made on this
                            ' connection.
                            result.lastInsertRowId = CInt(_connection.LastInsertRowId())
                            commandResultList.Add(result)
                        Next
                    Else
                        ' Without rows the statement runs once with no parameter values bound,
                        ' which suits SQL that has no placeholders.
                        Dim result As New CommandResult
                        result.numRowsAffected = dbCmd.ExecuteNonQuery()
                        commandResultList.Add(result)
                    End If
                End Using
                ' Reached only when all rows ran. Leaving the Using after an exception disposes
                ' the transaction without a commit, which rolls it back.
                dbTransaction.Commit()
            End Using
        Catch e As SQLiteException
            ' This case is recorded and then thrown: the transaction was not committed and is
            ' rolled back, and the remaining batches do not run.
            If e.Message.StartsWith("SQL logic error") Then
                Dim newError As New CrudError("SQL logic error", "check for incorrect table or column names in the SQL string", e)
                _errors.Add(newError)
                Throw New SQLiteException(e.Message & " " & newError.errorMessage & "; SQL string->" & sqlString & "<-" & sqliteParams.Count, e)
            ElseIf e.Message.Contains("no such variable") Then
                Throw New SQLiteException(e.Message & " check that parameters in SQL string have correct prefix ('@')", e)
            ElseIf e.Message.Contains("unloaded reference to") Then
                Throw New SQLiteException(e.Message & " check that parameters in SQL string have correct prefix ('@') and SQL syntax is correct; SQL string->" & sqlString & "<-" & sqliteParams.Count, e)
            ElseIf e.Message = "no such variable: @" Then
                Throw New SQLiteException(e.Message & " check that parameters in SQL string have correct prefix ('@') and SQL syntax is correct; SQL string->" & sqlString & "<-" & sqliteParams.Count, e)
            ElseIf e.Message = "wrong number of arguments to function" Then
                Throw New SQLiteException(e.Message & " check that parameters in SQL string have correct prefix ('@') and SQL syntax is correct; SQL string->" & sqlString & "<-" & sqliteParams.Count, e)
            Else
                Throw New SQLiteException(e.Message & " SQL string->" & sqlString & "<-" & sqliteParams.Count, e)
            End If
        Catch e As InvalidOperationException
            ' Exception types other than these two are not caught here and reach the caller
            ' unwrapped; this one is rewrapped with the SQL text and row count.
            Throw New SQLiteException(e.Message & " SQL string->" & sqlString & "<-" & sqliteParams.Count & " Check the SQL for syntax errors; easier to debug this way (outside the context of a Mutex and Transaction).", e)
        End Try
        Return commandResultList
    End Function


    ''' <summary>
    ''' Uses the same locking pattern as ExecuteWithMutex, but for queries that return rows.
    ''' </summary>
    Friend Function QueryDataTableWithMutex(sqlString As String, sqliteParams As List(Of List(Of SQLiteParameter)), mutexName As String) As DataTable
        Dim paramsDataTable As DataTable = Nothing

        If mutexName IsNot Nothing Then
            Using namedMutex As New Threading.Mutex(False, mutexName)
                namedMutex.WaitOne()
                Try
                    paramsDataTable = read(sqlString, sqliteParams)
                Finally
                    namedMutex.ReleaseMutex()
                End Try
            End Using
        Else
            paramsDataTable = read(sqlString, sqliteParams)
        End If

        Return paramsDataTable
    End Function

    ''' <summary>
    ''' Runs the query once per parameter row and loads every result set into one DataTable, so the
    ''' returned table holds the results for all rows together; when there are no rows it runs once
    ''' without parameters.
    ''' </summary>
    Private Function read(ByVal sqlString As String, ByVal sqliteParams As List(Of List(Of SQLiteParameter))) As DataTable
        Dim paramsDataTable As New DataTable
        ' Also serves as the loop variable below, so on failure the message shows the parameters
        ' of the row being executed, or this empty list if no row had been reached.
        Dim sqliteParameterList As New List(Of SQLiteParameter)
        Try
            Using dbTransaction As SQLiteTransaction = _connection.BeginTransaction
                Using dbCmd As New SQLiteCommand(_connection)
                    dbCmd.CommandText = sqlString
                    If Any(sqliteParams) Then
                        For Each sqliteParameterList In sqliteParams
                            ' Each row brings its own parameter objects carrying the same names,
                            ' so the previous row's set must be removed before the next is added.
                            dbCmd.Parameters.Clear()
                            dbCmd.Parameters.AddRange(sqliteParameterList.ToArray)
                            Using dbReader As SQLiteDataReader = dbCmd.ExecuteReader
                                paramsDataTable.Load(dbReader)
                            End Using
                        Next
                    Else
                        Using dbReader As SQLiteDataReader = dbCmd.ExecuteReader
                            paramsDataTable.Load(dbReader)
                        End Using
                    End If
                End Using
                ' Reads are also wrapped in a transaction, which commits after every parameter row
                ' has been read.
                dbTransaction.Commit()
            End Using
        Catch e As SQLiteException
            If e.Message.StartsWith("SQL logic error") Then
                Dim newError As New CrudError("SQL logic error", "check for incorrect table or column names in the SQL string", e)
                _errors.Add(newError)
                Throw New SQLiteException(e.Message & " " & newError.errorMessage & "; SQL string->" & sqlString & "<-" & Join(sqliteParameterList), e)
            ElseIf e.Message.Contains("no such variable") Then
                Throw New SQLiteException(e.Message & " check that parameters in SQL string have correct prefix ('@')", e)
            ElseIf e.Message.Contains("unloaded reference to") Then
                Throw New SQLiteException(e.Message & " check that parameters in SQL string have correct prefix ('@') and SQL syntax is correct; SQL string->" & sqlString & "<-" & Join(sqliteParameterList), e)
            ElseIf e.Message = "wrong number of arguments to function" Then
                Throw New SQLiteException(e.Message & " check that parameters in SQL string have correct prefix ('@') and SQL syntax is correct; SQL string->" & sqlString & "<-" & Join(sqliteParameterList), e)
            ElseIf e.Message.StartsWith("ambiguous column name") And e.Message.Contains("SQL logic error") Then
                Throw New SQLiteException(e.Message & " check that parameters in SQL string have correct prefix ('@') and SQL syntax is correct; SQL string->" & sqlString & "<-" & Join(sqliteParameterList), e)
            Else
                Throw New SQLiteException(e.Message & " SQL string->" & sqlString & "<-" & Join(sqliteParameterList), e)
            End If
        Catch e As InvalidOperationException
            Throw New SQLiteException(" SQL string->" & sqlString & "<-" & Join(sqliteParameterList) & " Check the SQL for syntax errors; easier to debug this way (outside the context of a Mutex and Transaction).")
        Catch e As Exception
            ' Any other exception raised in the Try is also rewrapped, so failures from this block
            ' reach the caller as SQLiteException.
            Throw New SQLiteException(" SQL string->" & sqlString & "<-" & Join(sqliteParameterList) & " Unknown or unexpected exception; raised exception: " & e.ToString(), e)
        End Try
        Return paramsDataTable
    End Function

    Public Function insertRecords(tableName As String, insertFieldNames As List(Of String), insertValues As List(Of List(Of Object)), Optional mutexName As String = Nothing) As List(Of CommandResult)
        Dim results As New List(Of CommandResult)
        Dim sqlString As String = SqlQueryBuilder.BuildInsertStatement(tableName, insertFieldNames)
        ' Each batch runs in its own transaction, so earlier batches stay committed if a later one
        ' fails.
        Dim listOfListsOfInsertValues As List(Of List(Of List(Of Object))) = SplitIntoBatches(Of Object)(insertValues, LighterSettings.crudBatchSize)
        Dim partialResults As List(Of CommandResult)
        ' The prefix must match the one that BuildInsertStatement writes into the values list.
        Dim insertSqliteParameterList As List(Of SQLiteParameter) = SqlQueryBuilder.CreateParameters(insertFieldNames, sqliteParamCharacter)
        For Each insertValuesSingleBatch As List(Of List(Of Object)) In listOfListsOfInsertValues
            partialResults = ExecuteWithMutex(sqlString, insertSqliteParameterList, insertValuesSingleBatch, mutexName)
            results.AddRange(partialResults)
        Next
        Return results
    End Function

    ''' <summary>
    ''' Runs the select once for each row of whereValues and returns all matches in one table. When
    ''' Any finds no rows, the statement has no where clause and returns the whole table, with the
    ''' columns in selectFieldNames, or all columns when that list is empty.
    ''' </summary>
    Public Function readRecords(tableName As String, selectFieldNames As List(Of String), whereFieldNames As List(Of String), whereValues As List(Of List(Of Object)), Optional mutexName As String = Nothing) As DataTable
        Dim sqlString As String = SqlQueryBuilder.BuildSelectStatement(tableName, selectFieldNames, whereFieldNames, whereValues)
        ' Unlike the command methods, each row gets its own parameter objects with values already
        ' set, and read binds them by name after clearing the previous row's set.
        Dim sqliteParamsListOfLists As List(Of List(Of SQLiteParameter)) = SqlQueryBuilder.CreateWhereParameterRows(whereFieldNames, whereValues)
        Return QueryDataTableWithMutex(sqlString, sqliteParamsListOfLists, mutexName)
    End Function

    Public Function updateRecord(tableName As String, setFieldNames As List(Of String), setValues As List(Of Object), whereFieldNames As List(Of String), whereValues As List(Of Object), Optional mutexName As String = Nothing) As List(Of CommandResult)
        Dim listOfSetValues As List(Of List(Of Object)) = (New List(Of Object)() {
            setValues
        }).ToList
        Dim listOfWhereValues As List(Of List(Of Object)) = (New List(Of Object)() {
            whereValues
        }).ToList
        Dim setSqliteParameterList As List(Of SQLiteParameter) = SqlQueryBuilder.CreateParameters(setFieldNames, sqliteParamUpdateCharacter)
        Dim whereSqliteParameterList As List(Of SQLiteParameter) = SqlQueryBuilder.CreateParameters(whereFieldNames, sqliteParamCharacter)
        Return updateRecords(tableName, setFieldNames, setSqliteParameterList, listOfSetValues, whereFieldNames, whereSqliteParameterList, listOfWhereValues, mutexName)
    End Function

    ''' <summary>
    ''' Each value row must end up holding the set values followed by the where values, because
    ''' executeCore binds by position and the parameter list holds set parameters first, then where
    ''' parameters.
    ''' </summary>
    Public Function updateRecords(tableName As String, setFieldNames As List(Of String), ByRef setSqliteParameterList As List(Of SQLiteParameter), setParams As List(Of List(Of Object)), whereFieldNames As List(Of String), ByRef whereSqliteParameterList As List(Of SQLiteParameter), whereParams As List(Of List(Of Object)), Optional mutexName As String = Nothing) As List(Of CommandResult)
        Dim results As New List(Of CommandResult)
        ' Because BuildUpdateStatement is given a placeholder row, a where clause is always
        ' emitted; if whereFieldNames is empty there is no filter, and every row is updated.
        Dim sqlString As String = SqlQueryBuilder.BuildUpdateStatement(tableName, setFieldNames, whereFieldNames)

        ' This is the caller's own list, not a copy; AddRange appends the where parameters to it,
        ' so a list passed in here grows with each call.
        Dim sqliteParameterList As List(Of SQLiteParameter) = setSqliteParameterList
        sqliteParameterList.AddRange(whereSqliteParameterList)

        ' Refers to the caller's setParams list itself rather than a copy.
        Dim params As List(Of List(Of Object)) = setParams
        AddToList(params, whereParams)

        Dim listOfListsOfParams As List(Of List(Of List(Of Object))) = SplitIntoBatches(Of Object)(params, LighterSettings.crudBatchSize)
        For Each paramsSingleBatch As List(Of List(Of Object)) In listOfListsOfParams
            Dim partialResults As List(Of CommandResult) = ExecuteWithMutex(sqlString, sqliteParameterList, paramsSingleBatch, mutexName)
            results.AddRange(partialResults)
        Next
        Return results
    End Function


    ''' <summary>
    ''' Runs SQL supplied by the caller with optional parameter rows. sqliteParameterList is ByRef,
    ''' so a caller who passes Nothing gets back the empty list created here.
    ''' </summary>
    Public Function executeSql(sqlString As String, ByRef sqliteParameterList As List(Of SQLiteParameter), sqliteParams As List(Of List(Of Object)), Optional mutexName As String = Nothing) As List(Of CommandResult)

        Dim commandResults As New List(Of CommandResult)
        Dim batches As List(Of List(Of List(Of Object)))

        If sqliteParameterList Is Nothing Then
            sqliteParameterList = New List(Of SQLiteParameter)
        End If

        If sqliteParams Is Nothing Then
            sqliteParams = New List(Of List(Of Object))
        End If

        ' With no rows the statement runs once without parameters and yields one CommandResult
        ' whose lastInsertRowId is -1; otherwise the rows run in batches, each in its own
        ' transaction.
        If sqliteParams Is Nothing OrElse sqliteParams.Count = 0 Then
            commandResults.AddRange(ExecuteWithMutex(sqlString, sqliteParameterList, sqliteParams, mutexName))
        Else
            batches = SplitIntoBatches(Of Object)(sqliteParams, LighterSettings.crudBatchSize)
            For Each batch As List(Of List(Of Object)) In batches
                Dim partialResults As List(Of CommandResult) = ExecuteWithMutex(sqlString, sqliteParameterList, batch, mutexName)
                commandResults.AddRange(partialResults)
            Next
        End If

        Return commandResults
    End Function

End Class

''' <summary>
''' Only values travel as parameters; table and field names are written into the SQL text as given.
''' </summary>
Friend Module SqlQueryBuilder
    ' Where parameters and set parameters take different prefixes, so that a field named in both
    ' lists of an update gets two parameters.
    Friend Const sqliteParamCharacter As String = "@"
    Friend Const sqliteParamUpdateCharacter As String = "$"

    Friend Function BuildDeleteStatement(tableName As String, whereFieldNames As List(Of String), whereValues As List(Of List(Of Object))) As String
        'Assume whereValues is never Nothing
        Dim whereText As String = BuildWhereClause(whereFieldNames, whereValues)
        ' For whereFieldNames {"id"} and one value row this gives "delete from T where id = @id";
        ' without rows it gives "delete from T " with no filter.
        Return String.Format("delete from {0} {1}", tableName, whereText)
    End Function

    Friend Function BuildParameterList(Of T)(items As List(Of T), prefix As String) As String
        Return Join(items.Select(Function(value) prefix & value.ToString()).ToList())
    End Function

    Friend Function BuildAssignmentList(items As List(Of String), prefix As String) As String
        ' Produces "name = @name" forms.
        Return Join(items.Select(Function(value) BuildQualifiedEquality(value, prefix)).ToList())
    End Function

    Friend Function BuildSelectStatement(tableName As String, selectFieldNames As List(Of String), whereFieldNames As List(Of String),
                                    whereValues As List(Of List(Of Object))) As String
        'Assume whereValues is never Nothing
        Dim selectText As String = "*"
        ' When selectFieldNames has no entries, the "*" default selects every column.
        If Any(selectFieldNames) Then
            selectText = Join(selectFieldNames)
        End If
        Dim whereText As String = BuildWhereClause(whereFieldNames, whereValues)
        Return String.Format("select {0} from {1} {2}", selectText, tableName, whereText)
    End Function

    Friend Function BuildUpdateStatement(tableName As String, setFieldNames As List(Of String), whereFieldNames As List(Of String)) As String
        ' Set placeholders take "$", so a field that also appears in whereFieldNames, such as id,
        ' becomes $id in the set part and @id in the where part.
        Dim setText As String = BuildAssignmentList(setFieldNames, sqliteParamUpdateCharacter)
        ' The placeholder row only makes Any true so that BuildWhereClause emits the where clause;
        ' its value is never used.
        Dim whereText As String = BuildWhereClause(whereFieldNames, (New List(Of Object)() {(New Object() {New Object}).ToList}).ToList)
        Return String.Format("update {0} set {1} {2}", tableName, setText, whereText)
    End Function

    Friend Function BuildInsertStatement(tableName As String, insertFieldNames As List(Of String)) As String

        ' The column list and the placeholder list come from the same names in the same order, so
        ' value rows must follow the order of insertFieldNames.
        Dim insertFieldsText As String = Join(insertFieldNames)
        ' Bare "@field" names, not "field = @field".
        Dim sqliteFieldParamsText As String = BuildParameterList(insertFieldNames, sqliteParamCharacter)
        Return String.Format("insert into {0} ({1}) values ({2})", tableName, insertFieldsText, sqliteFieldParamsText)
    End Function

    Friend Function CreateParameters(fieldNames As List(Of String), prefix As String) As List(Of SQLiteParameter)
        Dim sqlParams As New List(Of SQLiteParameter)
        For i As Integer = 0 To fieldNames.Count - 1
            Dim sqliteParam As New SQLiteParameter(prefix & fieldNames(i))
            sqlParams.Add(sqliteParam)
        Next
        Return sqlParams
    End Function

    ''' <summary>
    ''' For fieldName qty and qualifier "$" this returns "qty = $qty".
    ''' </summary>
    Friend Function BuildQualifiedEquality(fieldName As String, qualifier As String) As String
        Return String.Format("{0} = {1}{2}", fieldName, qualifier, fieldName)
    End Function

    Friend Function BuildWhereClause(whereFieldNames As List(Of String), whereValues As List(Of List(Of Object))) As String
        Dim clauseText As String
        Dim clauseBuilder As New StringBuilder
        Dim isFirst As Boolean
        If Any(whereValues) Then
            isFirst = True
            For Each fieldName As String In whereFieldNames
                clauseText = String.Empty
                If isFirst Then
                    clauseText = "where " & BuildQualifiedEquality(fieldName, sqliteParamCharacter)
                    isFirst = False
                Else
                    clauseText = " and " & BuildQualifiedEquality(fieldName, sqliteParamCharacter)
                End If
                clauseBuilder.Append(clauseText)
            Next
        End If
        Return clauseBuilder.ToString()
    End Function

    ' This is called by readRecords.
    Friend Function CreateWhereParameterRows(whereFieldNames As List(Of String), whereValues As List(Of List(Of Object))) As List(Of List(Of SQLiteParameter))
        ' Builds one list of parameters with values per row of whereValues, pairing field i with
        ' value i. Each row needs at least as many values as there are field names, and any extra
        ' values are ignored.
        Dim listOfListOfParams As New List(Of List(Of SQLiteParameter))
        Dim singleListOfParams As List(Of SQLiteParameter)

        For Each paramList As List(Of Object) In whereValues
            singleListOfParams = New List(Of SQLiteParameter)
            For i As Integer = 0 To whereFieldNames.Count - 1
                Dim fieldName As String = whereFieldNames(i)
                Dim fieldValue = paramList(i)
                ' The name must carry the same prefix that BuildWhereClause writes into the where
                ' clause.
                Dim param As New SQLiteParameter(sqliteParamCharacter & fieldName, fieldValue)
                singleListOfParams.Add(param)
            Next
            listOfListOfParams.Add(singleListOfParams)
        Next

        Return listOfListOfParams
    End Function

End Module
