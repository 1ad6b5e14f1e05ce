''' <summary>
''' Creates a Book table in the database file given as the argument, then inserts, reads, updates
''' and deletes rows with Crud, printing each result.
''' </summary>
Module Program
    ''' <summary>
    ''' Its Title and Pages properties become columns of the Book table, after a default integer key
    ''' that SQLite numbers itself.
    ''' </summary>
    Public Class Book
        Public Property Title As String
        Public Property Pages As Integer
    End Class

    Sub Main(args As String())
        ' args(0) must hold the database file path; constructing the table creation is what
        ' creates the Book table, before Crud opens its own connection to the same file.
        Dim creation As New TableCreation(Of Book)(args(0))
        Dim crud As New Crud(args(0))
        Dim fields As New List(Of String) From {"Title", "Pages"}

        ' Each inner list is one row, with its values in the order of fields; insertRecords
        ' returns one result per row, so an empty table prints ids 1, 2 and 3.
        Dim rows As New List(Of List(Of Object)) From {
            New List(Of Object) From {"Dune", 412},
            New List(Of Object) From {"Emma", 474},
            New List(Of Object) From {"Ulysses", 730}}
        For Each result As CommandResult In crud.insertRecords("Book", fields, rows)
            Console.WriteLine("inserted: rows affected {0}, insert id {1}", result.numRowsAffected, result.lastInsertRowId)
        Next
        PrintRows("read", crud.readRecords("Book", Nothing, Nothing, New List(Of List(Of Object))))

        ' Sets Pages to 480 where Title equals Emma; one value row gives one result, read at index
        ' 0.
        Dim updated As List(Of CommandResult) = crud.updateRecord("Book", New List(Of String) From {"Pages"}, New List(Of Object) From {480}, New List(Of String) From {"Title"}, New List(Of Object) From {"Emma"})
        Console.WriteLine("updated: rows affected {0}", updated(0).numRowsAffected)

        Dim deleted As List(Of CommandResult) = crud.deleteRecords("Book", New List(Of String) From {"Title"}, New List(Of List(Of Object)) From {New List(Of Object) From {"Dune"}})
        Console.WriteLine("deleted: rows affected {0}", deleted(0).numRowsAffected)
        PrintRows("read again", crud.readRecords("Book", Nothing, Nothing, New List(Of List(Of Object))))
        crud.disconnectFromDatabase()
    End Sub

    Private Sub PrintRows(heading As String, table As DataTable)
        Console.WriteLine(heading & ":")
        For Each row As DataRow In table.Rows
            Console.WriteLine("  " & String.Join(" | ", row.ItemArray))
        Next
    End Sub
End Module
