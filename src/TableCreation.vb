Imports System.Data.SQLite

''' <summary>
''' Creates the SQLite table for T through Crud as part of construction.
''' </summary>
Public Class TableCreation(Of T)
    Protected ReadOnly _crud As Crud
    Protected ReadOnly _mutexName As String
    Protected _tableBlueprint As TableBlueprint(Of T)
    Friend Sub New(crud As Crud, recreateIfItAlreadyExists As Boolean, Optional mutexName As String = Nothing)
        _crud = crud
        _mutexName = mutexName
        ' The blueprint must exist before createTable, which reads it.
        createTableBlueprint()
        createTable(recreateIfItAlreadyExists)
    End Sub
    Public Sub New(libraryDatabaseName As String, Optional companyNumber As Integer? = Nothing, Optional recreateIfItAlreadyExists As Boolean = True, Optional mutexName As String = Nothing)
        _mutexName = mutexName
        _crud = New Crud(libraryDatabaseName, companyNumber)
        createTableBlueprint()
        createTable(recreateIfItAlreadyExists)
    End Sub
    Public Sub New()
    End Sub
    Public Sub createTable(recreateIfItAlreadyExists As Boolean)
        Dim tableName As String = _tableBlueprint.GetTableName
        If recreateIfItAlreadyExists Then
            Dim dropTableQuery As String = "drop table if exists " & tableName
            _crud.executeSql(dropTableQuery, Nothing, Nothing, _mutexName)
        End If
        ' Without the drop, an existing table is kept as it is. The name goes in unquoted, so it
        ' must be a valid identifier.
        Dim createTableQuery As String = "create table if not exists " & tableName & _tableBlueprint.GetCreateTableSql
        _crud.executeSql(createTableQuery, New List(Of SQLiteParameter), New List(Of List(Of Object)), _mutexName)
    End Sub
    Protected Overridable Sub createTableBlueprint()
        _tableBlueprint = New TableBlueprint(Of T)
    End Sub

End Class
