''' <summary>
''' Small list helpers for building SQL text and value rows.
''' </summary>
Friend Module CollectionHelpers
    Friend Function Any(list As ICollection) As Boolean
        Return list IsNot Nothing AndAlso list.Count > 0
    End Function

    ''' <summary>
    ''' The items' text joined with commas.
    ''' </summary>
    Friend Function Join(list As IEnumerable) As String
        Return String.Join(",", list.Cast(Of Object))
    End Function

    Friend Function listToCommaDelimitedString(list As List(Of String)) As String
        Return Join(list)
    End Function

    Friend Function listHasText(list As List(Of String)) As Boolean
        Return list IsNot Nothing AndAlso list.Exists(Function(name) Not String.IsNullOrEmpty(name))
    End Function

    ''' <summary>
    ''' True for arrays, lists and other enumerable types, but not for String.
    ''' </summary>
    Friend Function isCollectionType(type As Type) As Boolean
        Return type IsNot GetType(String) AndAlso GetType(IEnumerable).IsAssignableFrom(type)
    End Function

    ''' <summary>
    ''' Splits the rows, in order, into batches of at most batchSize rows. No rows give one empty
    ''' batch, so that a statement without value rows still runs once.
    ''' </summary>
    Friend Function SplitIntoBatches(Of T)(rows As List(Of List(Of T)), batchSize As Integer) As List(Of List(Of List(Of T)))
        Dim batches As New List(Of List(Of List(Of T)))
        If Not Any(rows) Then
            batches.Add(New List(Of List(Of T)))
            Return batches
        End If
        For start As Integer = 0 To rows.Count - 1 Step batchSize
            batches.Add(rows.GetRange(start, Math.Min(batchSize, rows.Count - start)))
        Next
        Return batches
    End Function

    ''' <summary>
    ''' Appends each row of moreRows to the row of the same index in rows.
    ''' </summary>
    Friend Sub AddToList(Of T)(rows As List(Of List(Of T)), moreRows As List(Of List(Of T)))
        For i As Integer = 0 To moreRows.Count - 1
            rows(i).AddRange(moreRows(i))
        Next
    End Sub

    Friend Function AsString(text As String) As String
        Return If(text, String.Empty)
    End Function
End Module
