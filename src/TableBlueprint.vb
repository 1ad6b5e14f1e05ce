' Maps objects of type T onto a SQLite table. It reads T's public properties once, filters them
' with LighterSettings, and builds an ordered list of field blueprints, sometimes headed by a
' default key field. Every later member walks that same list, so column definitions, parameter
' lists and value rows share one column order. Fields are split into key and non-key groups by
' isUserDefinedPrimaryKeyComponent, so full, key-only and non-key rows line up with the matching
' name or parameter lists.
Imports System.Data.SQLite
Imports System.Reflection
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Public Class TableBlueprint(Of T)
    Protected _fields As List(Of FieldBlueprint)
    Protected ReadOnly _genericType As Type
    ''' <summary>
    ''' True means the table has no configured key, and then fetchSqlitePrimaryKeyDefinition emits
    ''' no PRIMARY KEY clause.
    ''' </summary>
    Protected ReadOnly _hasDefaultPrimaryKey As Boolean
    Protected ReadOnly _qualifiedTypeProperties As List(Of PropertyInfo)
    Protected ReadOnly _tableName As String
    ''' <summary>
    ''' The steps depend on each other: _tableName must be set before the key check and the property
    ''' filter look it up, and _qualifiedTypeProperties must be filled before createFieldList walks
    ''' it. The table name is T's short Name, so it must match the settings keys exactly.
    ''' </summary>
    Friend Sub New()
        _genericType = GetType(T)
        _tableName = _genericType.Name
        ' Returns public instance and static properties, inherited ones included, in an order
        ' reflection does not guarantee, and that order becomes the column order.
        Dim genericProperties() As PropertyInfo = _genericType.GetProperties()
        _hasDefaultPrimaryKey = hasDefaultPrimaryKey(_tableName)
        _qualifiedTypeProperties = FilterQualifiedProperties(properties:=genericProperties, tableName:=_tableName, declaringTypeToKeep:=_genericType.Name)
        _fields = createFieldList()
    End Sub
    Private Function fetchPrimaryFields() As List(Of String)
        Return LighterSettings.fetchPrimaryFields(_tableName)
    End Function
    ''' <summary>
    ''' Only for a table with a configured key, it joins the names of key-flagged fields, in _fields
    ''' order, into ", PRIMARY KEY(...)"; the leading comma lets GetCreateTableSql append it
    ''' straight after the columns. With key {B, A} configured and properties read as A then B, the
    ''' clause lists A first. No flagged field gives an empty string.
    ''' </summary>
    Private Function fetchSqlitePrimaryKeyDefinition() As String
        Dim primaryKeyDefinition As String = String.Empty

        If Not _hasDefaultPrimaryKey Then
            Dim primaryFieldNames As New List(Of String)
            For Each blueprint As FieldBlueprint In _fields

                If blueprint.isUserDefinedPrimaryKeyComponent() Then primaryFieldNames.Add(blueprint.getFieldName())
            Next
            If primaryFieldNames.Count > 0 Then primaryKeyDefinition = String.Format(", PRIMARY KEY({0})", CollectionHelpers.listToCommaDelimitedString(primaryFieldNames))
        End If
        Return primaryKeyDefinition
    End Function
    Friend Function GetAllFieldNames() As List(Of String)
        Return GetFieldNames(False)
    End Function
    Friend Function GetTableName() As String
        Return _tableName
    End Function
    ''' <summary>
    ''' Despite the name, it passes True, so only fields flagged as user-defined key components are
    ''' returned.
    ''' </summary>
    Friend Function GetInsertableFieldNames() As List(Of String)
        Return GetFieldNames(True)
    End Function
    ''' <summary>
    ''' When the configured key list has no text by listHasText, a KeyFieldBlueprint named
    ''' cb(-1330812022) goes first and becomes the first column. Each property becomes a
    ''' PropertyFieldBlueprint flagged by whether settings list it as a key of this table.
    ''' </summary>
    Private Function createFieldList() As List(Of FieldBlueprint)
        Dim fieldList As New List(Of FieldBlueprint)
        If Not CollectionHelpers.listHasText(fetchPrimaryFields) Then
            Dim defaultPrimaryKeyBlueprint As New KeyFieldBlueprint(StringDecoder.cb(-1330812022), True)
            fieldList.Add(defaultPrimaryKeyBlueprint)
        End If
        Dim blueprint As PropertyFieldBlueprint
        For Each prop As PropertyInfo In _qualifiedTypeProperties
            blueprint = New PropertyFieldBlueprint(prop.Name, prop.PropertyType, prop, fieldIsPrimaryKey(_tableName, prop.Name))
            fieldList.Add(blueprint)
        Next
        Return fieldList
    End Function
    ''' <summary>
    ''' Drops collection-typed and excluded properties. When a name occurs twice, as with a derived
    ''' type hiding a base property, the one declared on declaringTypeToKeep replaces the earlier
    ''' entry and moves to the end. Otherwise the first one seen is kept.
    ''' </summary>
    Friend Function FilterQualifiedProperties(properties() As PropertyInfo, tableName As String, declaringTypeToKeep As String) As List(Of PropertyInfo)
        Dim propertyToEvaluate As PropertyInfo
        Dim qualifiedTypeProperties As New List(Of PropertyInfo)

        ' A table without an entry excludes nothing, and names must match exactly.
        Dim propertiesToExclude As List(Of String) = fetchPropertiesToExclude(tableName)
        Dim i As Integer
        For i = 0 To properties.Count() - 1
            propertyToEvaluate = properties(i)

            If Not CollectionHelpers.isCollectionType(propertyToEvaluate.PropertyType) AndAlso Not propertiesToExclude.Contains(propertyToEvaluate.Name) Then
                Dim duplicatedProperty As PropertyInfo = Nothing
                ' Names in the result stay unique, so at most one match is found.
                For Each p2 As PropertyInfo In qualifiedTypeProperties
                    If p2.Name = propertyToEvaluate.Name Then
                        duplicatedProperty = p2
                    End If
                Next
                If duplicatedProperty IsNot Nothing Then 'this might result from a child object inheriting from a base object that adds/overrides a property
                    ' Compares short type names, not Type objects, so any type with the same Name
                    ' wins here too.
                    If propertyToEvaluate.DeclaringType.Name = declaringTypeToKeep Then
                        qualifiedTypeProperties.Remove(duplicatedProperty)
                        qualifiedTypeProperties.Add(propertyToEvaluate)
                    End If
                Else
                    qualifiedTypeProperties.Add(propertyToEvaluate)
                End If
            End If
        Next
        Return qualifiedTypeProperties
    End Function
    Friend Function GetFieldNames(primaryFieldsOnly As Boolean) As List(Of String)
        Dim fieldList As New List(Of String)
        For Each blueprint As FieldBlueprint In _fields
            If Not primaryFieldsOnly OrElse blueprint.isUserDefinedPrimaryKeyComponent Then
                fieldList.Add(blueprint.getFieldName())
            End If
        Next
        Return fieldList
    End Function
    ''' <summary>
    ''' Indexes are inclusive. An out-of-range or reversed range, and also a start equal to the end,
    ''' falls back to the whole list: with 10 objects, (2, 5) gives rows 2 to 5, while (3, 3) or (0,
    ''' 10) gives rows 0 to 9. An empty list makes rangeEnd -1 and returns no rows.
    ''' </summary>
    Friend Function GetFieldValueRange(objects As List(Of T), rangeStart As Integer, rangeEnd As Integer) As List(Of List(Of Object))
        Dim dataRecords As New List(Of List(Of Object))
        If rangeStart < 0 OrElse rangeEnd > objects.Count - 1 OrElse rangeStart >= rangeEnd Then
            rangeStart = 0
            rangeEnd = objects.Count - 1
        End If
        Dim instance As T
        Dim fieldValue As Object
        Dim dataRecord As List(Of Object)
        For i = rangeStart To rangeEnd
            instance = objects(i)

            dataRecord = New List(Of Object)
            For Each f As FieldBlueprint In _fields
                fieldValue = f.calculateFieldValue(Of T)(instance)
                dataRecord.Add(fieldValue)
            Next
            dataRecords.Add(dataRecord)
        Next
        Return dataRecords
    End Function
    ''' <summary>
    ''' Creates named parameters with no values, prefixing each field name with cb(-1330814613);
    ''' with the same flag, their order matches GetFieldNames.
    ''' </summary>
    Friend Function CreateSqliteParameters(primaryFieldsOnly As Boolean) As List(Of SQLiteParameter)
        Dim fieldParameters As New List(Of SQLiteParameter)
        Dim p As SQLiteParameter
        For Each blueprint As FieldBlueprint In _fields
            If Not primaryFieldsOnly OrElse blueprint.isUserDefinedPrimaryKeyComponent() Then
                p = New SQLiteParameter(StringDecoder.cb(-1330814613) & blueprint.getFieldName())
                fieldParameters.Add(p)
            End If
        Next
        Return fieldParameters
    End Function
    ''' <summary>
    ''' Uses the same filter as CreateSqliteParameters, so with the same flag each row's values line
    ''' up with those parameters.
    ''' </summary>
    Friend Function GetFieldValueRows(instances As List(Of T), userDefinedPrimaryKeysOnly As Boolean) As List(Of List(Of Object))
        Dim dataArray As New List(Of List(Of Object))
        Dim existingRecord As List(Of Object)
        For Each instance In instances
            existingRecord = New List(Of Object)
            For Each b In _fields
                If Not userDefinedPrimaryKeysOnly OrElse b.isUserDefinedPrimaryKeyComponent Then
                    existingRecord.Add(b.calculateFieldValue(Of T)(instance))
                End If
            Next
            dataArray.Add(existingRecord)
        Next
        Return dataArray
    End Function
    Friend Function GetCreateTableSql() As String
        Dim fieldDefinitions As New List(Of String)
        Dim singleFieldDefinition As String
        For Each blueprint As FieldBlueprint In _fields
            singleFieldDefinition = blueprint.getSqliteFieldCreationText
            fieldDefinitions.Add(singleFieldDefinition)
        Next
        Return String.Format("({0}{1})", CollectionHelpers.listToCommaDelimitedString(fieldDefinitions), fetchSqlitePrimaryKeyDefinition())
    End Function
    ''' <summary>
    ''' Each instance gets one list of parameters for its key-flagged fields, already holding their
    ''' values and named with a different prefix than CreateSqliteParameters uses; with no flagged
    ''' field, each list is empty.
    ''' </summary>
    Friend Function CreateInsertParameterRows(instances As List(Of T)) As List(Of List(Of SQLiteParameter))
        Dim parameters As New List(Of List(Of SQLiteParameter))

        Dim existingRecord As List(Of SQLiteParameter)
        Dim updateParam As SQLiteParameter
        For Each instance As T In instances

            existingRecord = New List(Of SQLiteParameter)
            For Each b As FieldBlueprint In _fields
                If b.isUserDefinedPrimaryKeyComponent Then
                    updateParam = New SQLiteParameter(StringDecoder.cb(-1330814392) & b.getFieldName, b.calculateFieldValue(Of T)(instance))
                    existingRecord.Add(updateParam)
                End If

            Next
            parameters.Add(existingRecord)
        Next
        Return parameters
    End Function
    ''' <summary>
    ''' Holds exactly the fields CreateInsertParameterRows skips, so for one instance the two
    ''' results together cover every field once.
    ''' </summary>
    Friend Function GetNonKeyFieldValueRows(instances As List(Of T)) As List(Of List(Of Object))
        Dim dataArray As New List(Of List(Of Object))
        Dim existingRecord As List(Of Object)
        Dim fieldValue As Object
        For Each instance In instances
            existingRecord = New List(Of Object)
            For Each b In _fields
                If Not b.isUserDefinedPrimaryKeyComponent Then
                    fieldValue = b.calculateFieldValue(Of T)(instance)
                    existingRecord.Add(fieldValue)
                End If
            Next
            dataArray.Add(existingRecord)
        Next
        Return dataArray
    End Function

End Class
