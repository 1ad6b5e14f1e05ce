Imports System.Data.SQLite
Imports System.IO
Imports Xunit

''' <summary>
''' Each test gets its own folder from DatabaseTest and builds the Book table with plain SQL, so
''' these tests use Crud without TableCreation; Title is UNIQUE so that a repeated insert fails.
''' </summary>
Public Class CrudTests
    Inherits DatabaseTest

    ''' <summary>
    ''' The base class's field initializers run before this one, so _file already names this test's
    ''' database file.
    ''' </summary>
    Private ReadOnly _crud As New Crud(_file)
    Private ReadOnly _fields As New List(Of String) From {"Title", "Pages"}

    Public Sub New()
        _crud.executeSql("create table Book (Id INTEGER PRIMARY KEY, Title TEXT UNIQUE, Pages INTEGER)", Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Each array becomes one value row: Rows({"Dune", 412}, {"Emma", 474}) gives two rows of two
    ''' values.
    ''' </summary>
    Private Shared Function Rows(ParamArray values As Object()()) As List(Of List(Of Object))
        Return values.Select(Function(row) row.ToList()).ToList()
    End Function

    Private Function InsertThreeBooks() As List(Of CommandResult)
        Return _crud.insertRecords("Book", _fields, Rows({"Dune", 412}, {"Emma", 474}, {"Ulysses", 730}))
    End Function

    ''' <summary>
    ''' Reads only Title and sorts it, so the result doesn't depend on row order; an empty table
    ''' gives "". Passing another Crud reads its file instead.
    ''' </summary>
    Private Function Titles(Optional crud As Crud = Nothing) As String
        Dim table As DataTable = If(crud, _crud).readRecords("Book", New List(Of String) From {"Title"}, Nothing, New List(Of List(Of Object)))
        Return String.Join(",", table.Rows.Cast(Of DataRow).Select(Function(row) row("Title")).OrderBy(Function(title) title))
    End Function

    <Fact>
    Public Sub InsertRecordsGivesOneResultARowWithItsNewId()
        Dim results As List(Of CommandResult) = InsertThreeBooks()

        ' One result per row, each affecting one row; the ids run 1 to 3 because the table starts
        ' empty.
        Assert.Equal({1, 1, 1}, results.Select(Function(r) r.numRowsAffected))
        Assert.Equal({1, 2, 3}, results.Select(Function(r) r.lastInsertRowId))
    End Sub

    <Fact>
    Public Sub InsertRecordsPutsInRowsBeyondOneBatch()
        ' One row more than the batch size forces a second batch: with a size of 100 the rows
        ' would go in batches of 100 and 1.
        Dim many As List(Of List(Of Object)) = Enumerable.Range(0, LighterSettings.crudBatchSize + 1).Select(Function(i) New List(Of Object) From {"Book " & i, i}).ToList()

        Assert.Equal(LighterSettings.crudBatchSize + 1, _crud.insertRecords("Book", _fields, many).Count)
        ' The field text passes through as written, so count(*) as n works as a column; SQLite
        ' returns the count as a 64-bit integer, hence CLng.
        Assert.Equal(CLng(LighterSettings.crudBatchSize + 1), _crud.readRecords("Book", New List(Of String) From {"count(*) as n"}, Nothing, New List(Of List(Of Object))).Rows(0)("n"))
    End Sub

    <Fact>
    Public Sub ReadRecordsReadsAllChosenColumnsOrTheRowsOfEveryWhereRow()
        InsertThreeBooks()

        Dim all As DataTable = _crud.readRecords("Book", Nothing, Nothing, New List(Of List(Of Object)))
        Assert.Equal(3, all.Rows.Count)
        Assert.Equal({"Id", "Title", "Pages"}, all.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal("Dune,Emma,Ulysses", Titles())

        ' The results follow the where rows' order: 730 comes first, so Ulysses is read before
        ' Dune.
        Dim two As DataTable = _crud.readRecords("Book", New List(Of String) From {"Title"}, New List(Of String) From {"Pages"}, Rows({730}, {412}))
        Assert.Equal({"Ulysses", "Dune"}, two.Rows.Cast(Of DataRow).Select(Function(row) row("Title")))
    End Sub

    <Fact>
    Public Sub UpdateRecordSetsValuesWhereAFieldEqualsAValueAlsoWhenBothListsNameIt()
        InsertThreeBooks()

        ' Title is both set and matched, with different values, and the update still hits the one
        ' Emma row.
        Assert.Equal(1, _crud.updateRecord("Book", New List(Of String) From {"Title"}, New List(Of Object) From {"Persuasion"}, New List(Of String) From {"Title"}, New List(Of Object) From {"Emma"})(0).numRowsAffected)
        _crud.updateRecord("Book", New List(Of String) From {"Pages"}, New List(Of Object) From {1}, New List(Of String) From {"Title"}, New List(Of Object) From {"Dune"})

        Assert.Equal("Dune,Persuasion,Ulysses", Titles())
        Assert.Equal(1L, _crud.readRecords("Book", Nothing, New List(Of String) From {"Title"}, Rows({"Dune"})).Rows(0)("Pages"))
    End Sub

    <Fact>
    Public Sub UpdateRecordsRunsEveryValueRowWithTheCallersParameters()
        InsertThreeBooks()
        ' The caller's parameters bind by index: set row i pairs with where row i, so Dune gets 10
        ' pages, Ulysses 20, and Emma keeps 474.
        Dim setParameters As New List(Of SQLiteParameter) From {New SQLiteParameter("$Pages")}
        Dim whereParameters As New List(Of SQLiteParameter) From {New SQLiteParameter("@Title")}

        Dim results As List(Of CommandResult) = _crud.updateRecords("Book", New List(Of String) From {"Pages"}, setParameters, Rows({10}, {20}), New List(Of String) From {"Title"}, whereParameters, Rows({"Dune"}, {"Ulysses"}))

        Assert.Equal({1, 1}, results.Select(Function(r) r.numRowsAffected))
        Dim pages As DataTable = _crud.readRecords("Book", New List(Of String) From {"Pages"}, Nothing, New List(Of List(Of Object)))
        Assert.Equal({10L, 474L, 20L}, pages.Rows.Cast(Of DataRow).Select(Function(row) row("Pages")))
    End Sub

    <Fact>
    Public Sub DeleteRecordsRemovesTheRowsWhereValuesNameOrEveryRowWithoutThem()
        InsertThreeBooks()

        Assert.Equal({1, 1}, _crud.deleteRecords("Book", New List(Of String) From {"Title"}, Rows({"Dune"}, {"Emma"})).Select(Function(r) r.numRowsAffected))
        Assert.Equal("Ulysses", Titles())
        ' An empty field list with no value rows deletes every remaining row in one statement,
        ' here the one left.
        Assert.Equal(1, _crud.deleteRecords("Book", New List(Of String), Nothing).Single().numRowsAffected)
        Assert.Equal("", Titles())
    End Sub

    <Fact>
    Public Sub ExecuteSqlRunsOnceWithoutValueRowsAndOnceARowWithThem()
        InsertThreeBooks()

        ' Without parameters or value rows the SQL runs once, and its single result counts all
        ' three updated rows.
        Assert.Equal(3, _crud.executeSql("update Book set Pages = Pages + 1", Nothing, Nothing).Single().numRowsAffected)
        ' With value rows it runs once per row, binding @t to each title; the new ids continue
        ' after the three books.
        Dim results As List(Of CommandResult) = _crud.executeSql("insert into Book (Title) values (@t)", New List(Of SQLiteParameter) From {New SQLiteParameter("@t")}, Rows({"Kim"}, {"Nana"}))

        Assert.Equal({4, 5}, results.Select(Function(r) r.lastInsertRowId))
        Assert.Equal("Dune,Emma,Kim,Nana,Ulysses", Titles())
        Assert.Equal(413L, _crud.readRecords("Book", Nothing, New List(Of String) From {"Title"}, Rows({"Dune"})).Rows(0)("Pages"))
    End Sub

    <Fact>
    Public Sub EveryCallHoldsTheNamedMutexWhileItRuns()
        ' A fresh name, so no other test shares this mutex.
        Dim name As String = "sqlighter-test-" & Guid.NewGuid().ToString("N")
        ' Each call takes the mutex name as its last argument and must wait while this thread
        ' holds it.
        AssertWaitsForMutex(name, Sub() _crud.insertRecords("Book", _fields, Rows({"Dune", 412}), name))
        AssertWaitsForMutex(name, Sub() _crud.readRecords("Book", Nothing, Nothing, New List(Of List(Of Object)), name))
        AssertWaitsForMutex(name, Sub() _crud.updateRecord("Book", _fields, New List(Of Object) From {"Emma", 474}, New List(Of String) From {"Title"}, New List(Of Object) From {"Dune"}, name))
        AssertWaitsForMutex(name, Sub() _crud.deleteRecords("Book", New List(Of String), Nothing, name))
        AssertWaitsForMutex(name, Sub() _crud.executeSql("delete from Book", Nothing, Nothing, name))
    End Sub

    <Fact>
    Public Sub DisconnectFromDatabaseClosesTheConnectionAndASecondCallDoesNothing()
        _crud.disconnectFromDatabase()
        ' The second call must not throw; only later use of the closed connection fails.
        _crud.disconnectFromDatabase()

        Assert.ThrowsAny(Of Exception)(Function() InsertThreeBooks())
    End Sub

    <Fact>
    Public Sub EveryFailureThrowsWithTheSqlAndItsCauseAndLogicErrorsAreAlsoRecorded()
        ' Pagez is no column of Book, and the exception message carries the failing SQL text.
        Dim write As SQLiteException = Assert.Throws(Of SQLiteException)(Function() _crud.insertRecords("Book", New List(Of String) From {"Title", "Pagez"}, Rows({"Dune", 412})))
        Assert.Contains("insert into Book (Title,Pagez)", write.Message)
        Assert.Throws(Of SQLiteException)(Function() _crud.readRecords("Missing", Nothing, Nothing, New List(Of List(Of Object))))

        ' Both failures are recorded in order and classed as SQL logic errors; SQLite's detail
        ' stays in the concatenated error.
        Assert.Equal({"SQL logic error", "SQL logic error"}, _crud.GetErrors().Select(Function(e) e.errorType))
        Assert.Contains("has no column named Pagez", _crud.GetErrors()(0).concatenatedError)

        InsertThreeBooks()
        ' Title is UNIQUE, so repeating Dune fails; the message shows the parameterized statement,
        ' and the table still holds each title once.
        Dim repeated As SQLiteException = Assert.Throws(Of SQLiteException)(Function() InsertThreeBooks())
        Assert.Contains("insert into Book (Title,Pages) values (@Title,@Pages)", repeated.Message)
        Assert.Equal("Dune,Emma,Ulysses", Titles())

        Dim notADatabase As String = Path.Combine(_folder, "notes.db")
        ' 1024 bytes of x are no SQLite file, so reading through a Crud on it throws, keeping
        ' SQLite's own exception as the inner one.
        File.WriteAllText(notADatabase, New String("x"c, 1024))
        Dim unread As SQLiteException = Assert.Throws(Of SQLiteException)(Function() Titles(New Crud(notADatabase)))
        Assert.Contains("file is not a database", unread.Message)
        Assert.IsType(Of SQLiteException)(unread.InnerException)
    End Sub

    <Fact>
    Public Sub CrudErrorClassifiesTheTwoMessageShapesItKnows()
        ' A message with "SQL logic error" gets advice; "wrong number of arguments" gets a type
        ' but no advice, and the other message gets neither.
        Dim logic As New CrudError(New Exception("SQL logic error" & vbLf & "no such column: x"))
        Dim arguments As New CrudError(New Exception("wrong number of arguments to function abs()"))
        Dim other As New CrudError(New Exception("disk I/O error"))

        Assert.Equal("check for incorrect table or column names in the SQL string", logic.errorMessage)
        Assert.Equal({"SQL logic error", "wrong number of arguments", ""}, {logic.errorType, arguments.errorType, other.errorType})
        Assert.Equal({"", ""}, {arguments.errorMessage, other.errorMessage})
    End Sub

    <Fact>
    Public Sub ACompanyNumberWorksOnTheCompanysOwnFile()
        ' Company 7 works on books_7.db beside books.db, so its row never shows in the main file's
        ' Book table.
        Dim company As New Crud(_file, 7)
        company.executeSql("create table Book (Id INTEGER PRIMARY KEY, Title TEXT)", Nothing, Nothing)
        company.insertRecords("Book", New List(Of String) From {"Title"}, Rows({"Kim"}))

        Assert.True(File.Exists(Path.Combine(_folder, "books_7.db")))
        Assert.Equal("Kim", Titles(company))
        Assert.Equal("", Titles())
    End Sub
End Class
