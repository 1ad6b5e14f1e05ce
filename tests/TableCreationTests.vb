Imports System.Data.SQLite
Imports Xunit

''' <summary>
''' The created table gets only Title and Pages from this record type, so the list and byte-array
''' properties get no column.
''' </summary>
Public Class Book
    Public Property Title As String
    Public Property Pages As Integer
    Public Property Tags As List(Of String)
    Public Property Cover As Byte()
End Class

''' <summary>
''' Named like a table that LighterSettings configures: its key names are s1330812727 and
''' s1330812711, and s1330811975 is excluded.
''' </summary>
Public Class s1330811985
    Public Property s1330812711 As String
    Public Property Name As String
    Public Property s1330811975 As String
    ''' <summary>
    ''' The key properties are declared first and last, and the key clause follows this order, not
    ''' the settings' order.
    ''' </summary>
    Public Property s1330812727 As Integer
End Class

Public Class Shelf
    Public Property Label As String
    Public Property Size As Integer
End Class

Public Class NarrowShelf
    Inherits Shelf
    ''' <summary>
    ''' Shadows gives NarrowShelf an Integer Label besides the String one it inherits from Shelf;
    ''' the last test needs that repeated name.
    ''' </summary>
    Public Shadows Property Label As Integer
End Class

Public Class TitleOnlyBookCreation
    Inherits TableCreation(Of Book)

    Public Sub New(file As String)
        MyBase.New(file)
    End Sub

    ''' <summary>
    ''' The table that the base constructor creates follows the blueprint set here instead of the
    ''' default one.
    ''' </summary>
    Protected Overrides Sub createTableBlueprint()
        _tableBlueprint = New TitleOnlyBlueprint()
    End Sub

    Private Class TitleOnlyBlueprint
        Inherits TableBlueprint(Of Book)

        Public Sub New()
            ' With the default key first, index 2 is Pages, so the table keeps only the key and
            ' Title.
            _fields.RemoveAt(2)
        End Sub
    End Class
End Class

Public Class TableCreationTests
    Inherits DatabaseTest

    Private ReadOnly _crud As New Crud(_file)

    Private Function Columns(tableName As String) As String
        Dim table As DataTable = _crud.readRecords("pragma_table_info('" & tableName & "')", New List(Of String) From {"name"}, Nothing, New List(Of List(Of Object)))
        Return String.Join(",", table.Rows.Cast(Of DataRow).Select(Function(row) row("name")))
    End Function

    ''' <summary>
    ''' One value row per title; the key column is left for SQLite to number.
    ''' </summary>
    Private Function InsertBooks(ParamArray titles As String()) As List(Of CommandResult)
        Return _crud.insertRecords("Book", New List(Of String) From {"Title"}, titles.Select(Function(title) New List(Of Object) From {title}).ToList())
    End Function

    <Fact>
    Public Sub ATableWithoutConfiguredKeyGetsTheDefaultKeyFirstAndNumbersItsRows()
        Dim creation As New TableCreation(Of Book)(_file)

        ' The default key column comes first, before the properties in declaration order.
        Assert.Equal(StringDecoder.cb(-1330812022) & ",Title,Pages", Columns("Book"))
        InsertBooks("Dune", "Emma", "Ulysses")
        Dim keys As DataTable = _crud.readRecords("Book", New List(Of String) From {StringDecoder.cb(-1330812022)}, Nothing, New List(Of List(Of Object)))
        Assert.Equal({1L, 2L, 3L}, keys.Rows.Cast(Of DataRow).Select(Function(row) row(0)))
    End Sub

    <Fact>
    Public Sub AConfiguredTableLeavesOutTheExcludedPropertyAndKeysOnItsNamesInPropertyOrder()
        Dim creation As New TableCreation(Of s1330811985)(_file)
        Dim fields As New List(Of String) From {"s1330812711", "Name", "s1330812727"}

        ' s1330811975 is excluded, and the key columns keep their property positions.
        Assert.Equal("s1330812711,Name,s1330812727", Columns("s1330811985"))
        ' The keys are listed in property order after the columns, which carry no declared type
        ' here.
        Assert.Equal("(s1330812711,Name,s1330812727, PRIMARY KEY(s1330812711,s1330812727))", New TableBlueprint(Of s1330811985)().GetCreateTableSql())
        _crud.insertRecords("s1330811985", fields, New List(Of List(Of Object)) From {New List(Of Object) From {"a", "first", 1}, New List(Of Object) From {"a", "second", 2}})
        ' s1330812711 a with 1 repeats the first row's key, while a with 2 differed only in its
        ' second part and was accepted.
        Assert.Throws(Of SQLiteException)(Function() _crud.insertRecords("s1330811985", fields, New List(Of List(Of Object)) From {New List(Of Object) From {"a", "again", 1}}))
        Dim record As New s1330811985 With {.s1330812711 = "a", .Name = "third", .s1330812727 = 3}
        ' Value rows without key fields: one row per record, holding just Name.
        Assert.Equal({"third"}, New TableBlueprint(Of s1330811985)().GetNonKeyFieldValueRows(New List(Of s1330811985) From {record}).Single())
    End Sub

    <Fact>
    Public Sub RecreatingDropsTheRowsAndNotRecreatingKeepsThem()
        Dim creation As New TableCreation(Of Book)(_file)
        InsertBooks("Dune")

        ' False keeps Dune in place; True in the next step leaves the table empty.
        creation = New TableCreation(Of Book)(_file, recreateIfItAlreadyExists:=False)
        Assert.Equal(1, _crud.readRecords("Book", Nothing, Nothing, New List(Of List(Of Object))).Rows.Count)

        creation = New TableCreation(Of Book)(_file, recreateIfItAlreadyExists:=True)
        Assert.Equal(0, _crud.readRecords("Book", Nothing, Nothing, New List(Of List(Of Object))).Rows.Count)
    End Sub

    <Fact>
    Public Sub ASubclassBlueprintGivesTheTableItsColumns()
        Dim creation As New TitleOnlyBookCreation(_file)

        Assert.Equal(StringDecoder.cb(-1330812022) & ",Title", Columns("Book"))
    End Sub

    <Fact>
    Public Sub TableCreationHoldsTheGivenMutexForItsStatements()
        Dim name As String = "sqlighter-test-" & Guid.NewGuid().ToString("N")
        ' The constructor's statements wait for the mutex; once it is released the table is made
        ' with its three columns.
        AssertWaitsForMutex(name, Function() New TableCreation(Of Book)(_file, mutexName:=name))
        Assert.Equal(3, Columns("Book").Split(","c).Length)
    End Sub

    <Fact>
    Public Sub TheSettingsLookupsAnswerFromTheirDictionariesAndPassUnlistedNames()
        ' Keys come back in settings order, the reverse of the column order above.
        Assert.Equal({"s1330812727", "s1330812711"}, LighterSettings.fetchPrimaryFields("s1330811985"))
        Assert.Empty(LighterSettings.fetchPrimaryFields("Book"))
        Assert.Equal({"s1330812022", "s1330812029"}, LighterSettings.fetchPropertiesToExclude("s1330811916"))
        Assert.Empty(LighterSettings.fetchPropertiesToExclude("Book"))
        Assert.True(LighterSettings.fieldIsPrimaryKey("s1330811985", "s1330812711"))
        Assert.False(LighterSettings.fieldIsPrimaryKey("s1330811985", "Name"))
        Assert.False(LighterSettings.fieldIsPrimaryKey("Book", "s1330812711"))
        ' A listed name maps to another; any other name comes back unchanged.
        Assert.Equal("s1330811239", LighterSettings.getPiTableName("s1330813228"))
        Assert.Equal("Book", LighterSettings.getPiTableName("Book"))
        ' Book, with no configured key, gets the default key; the configured table does not.
        Assert.True(LighterSettings.hasDefaultPrimaryKey("Book"))
        Assert.False(LighterSettings.hasDefaultPrimaryKey("s1330811985"))
    End Sub

    <Fact>
    Public Sub ARepeatedPropertyNameKeepsTheOneDeclaredOnTheSkippedTypeAtTheEnd()
        Dim shelf As Reflection.PropertyInfo() = GetType(Shelf).GetProperties()
        Dim narrow As Reflection.PropertyInfo = GetType(NarrowShelf).GetProperty("Label", GetType(Integer))
        Dim blueprint As New TableBlueprint(Of NarrowShelf)

        ' Given Shelf's properties plus NarrowShelf's Label, with NarrowShelf as the third
        ' argument one Label survives, NarrowShelf's, placed after Size; with Shelf instead,
        ' Shelf's first property stays first.
        Dim kept As List(Of Reflection.PropertyInfo) = blueprint.FilterQualifiedProperties(shelf.Append(narrow).ToArray(), "NarrowShelf", "NarrowShelf")
        Assert.Equal({"Size", "Label"}, kept.Select(Function(p) p.Name))
        Assert.Same(narrow, kept(1))
        Assert.Same(shelf(0), blueprint.FilterQualifiedProperties(shelf.Append(narrow).ToArray(), "NarrowShelf", "Shelf")(0))
        ' The blueprint's field names start with the default key's name, then Label and Size.
        Assert.Equal({"s1330812022", "Label", "Size"}, blueprint.GetAllFieldNames())
    End Sub
End Class
