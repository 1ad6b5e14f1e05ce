Imports System.Data.SQLite
Imports System.IO

''' <summary>
''' Opens the SQLite database file (SQLite creates it when missing). A company number gives the
''' company a file of its own: books.db and 7 give books_7.db.
''' </summary>
Friend Class DatabaseAccess
    Friend ReadOnly Property connection As SQLiteConnection

    Friend Sub New(libraryDatabaseName As String, companyNumber As Integer?)
        Dim fileName As String = libraryDatabaseName
        If companyNumber.HasValue Then
            fileName = Path.Combine(Path.GetDirectoryName(libraryDatabaseName), Path.GetFileNameWithoutExtension(libraryDatabaseName) & "_" & companyNumber.Value & Path.GetExtension(libraryDatabaseName))
        End If
        connection = New SQLiteConnection("Data Source=" & fileName)
        connection.Open()
    End Sub
End Class
