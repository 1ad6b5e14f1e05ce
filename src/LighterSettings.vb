' Holds fixed per-table configuration and the lookups TableBlueprint uses: properties to leave out
' of a table, fields that form its key, how one table name translates to another, and a type-name
' map, plus shared JSON serializer settings and a two-digit formatter. The maps are built once,
' when the module is first used, and exposed through read-only properties. Every lookup helper
' goes through TryGetValue, so an unknown table name yields an empty list, False, True or the name
' itself instead of an exception. A null name still throws from the dictionary.
Imports Newtonsoft.Json

Public Module LighterSettings
    Private ReadOnly _crudBatchSize As Integer = 10000
    ''' <summary>
    ''' Keys are table names and values are property names that FilterQualifiedProperties drops;
    ''' both tables listed here also have entries in _primaryKeysByTable. The first table's list
    ''' includes cb(-1330812022), the same name createFieldList gives the default key field. Keys
    ''' and names are compared with the default case-sensitive string comparer.
    ''' </summary>
    Private ReadOnly _excludedFieldsByTable As New Dictionary(Of String, String()) From {
        {
            StringDecoder.cb(-1330811916),
            {
                StringDecoder.cb(-1330812022),
                StringDecoder.cb(-1330812029)
            }
        },
        {
            StringDecoder.cb(-1330811985),
            {
                StringDecoder.cb(-1330811975)
            }
        }
       }

    Private ReadOnly _piMutexName As String = "Sage50_vsd_Changes_Watcher"

    ''' <summary>
    ''' A table listed here has a configured key, so hasDefaultPrimaryKey returns False for it; any
    ''' other table gets the default key field from TableBlueprint. Every entry but the first starts
    ''' with cb(-1330812727). The order inside an array does not set the PRIMARY KEY column order,
    ''' which follows property order, and a name that matches no property is ignored. A repeated key
    ''' would make the initializer's Add throw while the module is initialized, leaving every member
    ''' unusable.
    ''' </summary>
    Private ReadOnly _primaryKeysByTable As New Dictionary(Of String, String()) From {
        {StringDecoder.cb(-1330812906), {StringDecoder.cb(-1330812889)}},
        {StringDecoder.cb(-1330812870), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330812711)}},
        {StringDecoder.cb(-1330812693), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330812678)}},
        {StringDecoder.cb(-1330812795), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330812777)}},
        {StringDecoder.cb(-1330812764), {StringDecoder.cb(-1330812727)}},
        {StringDecoder.cb(-1330813192), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330812022)}},
        {StringDecoder.cb(-1330813302), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330812602)}},
        {StringDecoder.cb(-1330812585), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330812571)}},
        {StringDecoder.cb(-1330812560), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330812665)}},
        {StringDecoder.cb(-1330812646), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330812711)}},
        {StringDecoder.cb(-1330812631), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330812618)}},
        {StringDecoder.cb(-1330813263), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330812475), StringDecoder.cb(-1330812464), StringDecoder.cb(-1330812446), StringDecoder.cb(-1330812427)}},
        {StringDecoder.cb(-1330812534), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330812526)}},
        {StringDecoder.cb(-1330813089), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330812510)}},
        {StringDecoder.cb(-1330811916), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330811317)}},
        {StringDecoder.cb(-1330811312), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330811289), StringDecoder.cb(-1330811278)}},
        {StringDecoder.cb(-1330811985), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330812711)}},
        {StringDecoder.cb(-1330811385), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330811369)}},
        {StringDecoder.cb(-1330811353), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330811369)}},
        {StringDecoder.cb(-1330811333), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330811195)}},
        {StringDecoder.cb(-1330812982), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330812678)}},
        {StringDecoder.cb(-1330811178), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330812022)}},
        {StringDecoder.cb(-1330811166), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330811250)}},
        {StringDecoder.cb(-1330811239), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330811221), StringDecoder.cb(-1330811215)}},
        {StringDecoder.cb(-1330811070), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330811221)}},
        {StringDecoder.cb(-1330811027), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330811250)}},
        {StringDecoder.cb(-1330812994), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330811010)}},
        {StringDecoder.cb(-1330811021), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330812711)}},
        {StringDecoder.cb(-1330813844), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330811106)}},
        {StringDecoder.cb(-1330813828), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330811096)}},
        {StringDecoder.cb(-1330811083), {StringDecoder.cb(-1330812727), StringDecoder.cb(-1330810933)}}
       }

    Private ReadOnly _sage50InsertBatchSize As Integer = 10000

    ''' <summary>
    ''' Many type names share the value cb(-1330812310); a lookup must match a key's exact
    ''' case-sensitive spelling.
    ''' </summary>
    Private ReadOnly _sqliteTypesByVisualBasicType As New Dictionary(Of String, String) From {
            {StringDecoder.cb(-1330810921), StringDecoder.cb(-1330812310)},
            {StringDecoder.cb(-1330810907), StringDecoder.cb(-1330812310)},
            {StringDecoder.cb(-1330810888), StringDecoder.cb(-1330810893)},
            {StringDecoder.cb(-1330811002), StringDecoder.cb(-1330810987)},
            {StringDecoder.cb(-1330810965), StringDecoder.cb(-1330810987)},
            {StringDecoder.cb(-1330810951), StringDecoder.cb(-1330811826)},
            {StringDecoder.cb(-1330811839), StringDecoder.cb(-1330812310)},
            {StringDecoder.cb(-1330811819), StringDecoder.cb(-1330812310)},
            {StringDecoder.cb(-1330811799), StringDecoder.cb(-1330812310)},
            {StringDecoder.cb(-1330811779), StringDecoder.cb(-1330811790)},
            {StringDecoder.cb(-1330811899), StringDecoder.cb(-1330812310)},
            {StringDecoder.cb(-1330811879), StringDecoder.cb(-1330811826)},
            {StringDecoder.cb(-1330813547), StringDecoder.cb(-1330810893)},
            {StringDecoder.cb(-1330811858), StringDecoder.cb(-1330812310)},
            {StringDecoder.cb(-1330811869), StringDecoder.cb(-1330812310)},
            {StringDecoder.cb(-1330811856), StringDecoder.cb(-1330812310)}
        }

    ''' <summary>
    ''' The mapping is many-to-one: cb(-1330811239) is the target of three keys and cb(-1330811312)
    ''' of two, so it cannot be reversed without losing names. A target can also be a key, as with
    ''' cb(-1330811385), but getPiTableName applies only one step: the key from cb(-1330813166)
    ''' yields cb(-1330811385), not that entry's own mapping.
    ''' </summary>
    Private ReadOnly _piTableNamesBySageTableNames As New Dictionary(Of String, String) From {
            {StringDecoder.cb(-1330813228), StringDecoder.cb(-1330811239)},
            {StringDecoder.cb(-1330812631), StringDecoder.cb(-1330813276)},
            {StringDecoder.cb(-1330811707), StringDecoder.cb(-1330812534)},
            {StringDecoder.cb(-1330813062), StringDecoder.cb(-1330811916)},
            {StringDecoder.cb(-1330813178), StringDecoder.cb(-1330811985)},
            {StringDecoder.cb(-1330811668), StringDecoder.cb(-1330811312)},
            {StringDecoder.cb(-1330811678), StringDecoder.cb(-1330811166)},
            {StringDecoder.cb(-1330811385), StringDecoder.cb(-1330811353)},
            {StringDecoder.cb(-1330813166), StringDecoder.cb(-1330811385)},
            {StringDecoder.cb(-1330812968), StringDecoder.cb(-1330811239)},
            {StringDecoder.cb(-1330812931), StringDecoder.cb(-1330811021)},
            {StringDecoder.cb(-1330813046), StringDecoder.cb(-1330811239)},
            {StringDecoder.cb(-1330813012), StringDecoder.cb(-1330812646)},
            {StringDecoder.cb(-1330813874), StringDecoder.cb(-1330811312)},
            {StringDecoder.cb(-1330813860), StringDecoder.cb(-1330811027)},
            {StringDecoder.cb(-1330813944), StringDecoder.cb(-1330811333)}
        }

    ''' <summary>
    ''' Friend and not ReadOnly, so any code in the assembly can replace this instance or change its
    ''' settings for every later serialization. Local handling converts DateTime values to local
    ''' time on read and write, and the format string carries no offset, so zone information is not
    ''' written. Members whose value is null are left out of the output.
    ''' </summary>
    Friend _serializerSettings As New JsonSerializerSettings With {
     .DateTimeZoneHandling = DateTimeZoneHandling.Local,
     .DateFormatString = "yyyy-MM-dd HH:mm:ss.fff",
     .NullValueHandling = NullValueHandling.Ignore
    }

    Public ReadOnly Property crudBatchSize As Integer
        Get
            Return _crudBatchSize
        End Get
    End Property
    ''' <summary>
    ''' Hands out the shared dictionary itself; ReadOnly only fixes the field's reference, so
    ''' entries added or removed through it change what fetchPropertiesToExclude returns for every
    ''' caller.
    ''' </summary>
    Public ReadOnly Property excludedFieldsByTable As Dictionary(Of String, String())
        Get
            Return _excludedFieldsByTable
        End Get
    End Property
    Public ReadOnly Property piMutexName As String
        Get
            Return _piMutexName
        End Get
    End Property
    Public ReadOnly Property piTableNamesBySageTableNames As Dictionary(Of String, String)
        Get
            Return _piTableNamesBySageTableNames
        End Get
    End Property
    ''' <summary>
    ''' Also returns the shared instance, so changes made through it affect fetchPrimaryFields,
    ''' fieldIsPrimaryKey and hasDefaultPrimaryKey.
    ''' </summary>
    Public ReadOnly Property primaryKeysByTable As Dictionary(Of String, String())
        Get
            Return _primaryKeysByTable
        End Get
    End Property
    Public ReadOnly Property sage50InsertBatchSize As Integer
        Get
            Return _sage50InsertBatchSize
        End Get
    End Property
    Public ReadOnly Property sqliteTypesByVisualBasicType As Dictionary(Of String, String)
        Get
            Return _sqliteTypesByVisualBasicType
        End Get
    End Property
    ''' <summary>
    ''' Accepts 0 through 99 and zero-pads the number to two characters, so 7 gives "07" and 42
    ''' gives "42"; 100 or -1 throws ArgumentOutOfRangeException, keeping suffixes between 00 and
    ''' 99.
    ''' </summary>
    Friend Function FormatTwoDigits(i As Integer) As String
        If i > 99 OrElse i < 0 Then Throw New ArgumentOutOfRangeException("The number " & i & " has too many digits to be appended to the name of a field that stores a list item.")
        Return i.ToString("00")
    End Function
    ''' <summary>
    ''' Returns a new list copied from the configured array, so callers can change it without
    ''' touching the settings; an unknown table gives an empty list.
    ''' </summary>
    Public Function fetchPrimaryFields(tableName As String) As List(Of String)

        Dim primaryFields As String() = {}
        ' TryGetValue sets primaryFields to Nothing when the table is missing, overwriting the
        ' initializer, so it is reset before ToList runs.
        If Not _primaryKeysByTable.TryGetValue(tableName, primaryFields) Then primaryFields = {}
        Return primaryFields.ToList()
    End Function
    ''' <summary>
    ''' A known table gives a copy of its array and an unknown one a fresh empty list, so callers
    ''' may add to the result freely.
    ''' </summary>
    Public Function fetchPropertiesToExclude(tableName As String) As List(Of String)
        Dim propertiesToExclude As String() = Nothing
        If excludedFieldsByTable.TryGetValue(tableName, propertiesToExclude) = True Then
            Return propertiesToExclude.ToList()
        Else
            Return New List(Of String)
        End If
    End Function
    ''' <summary>
    ''' False both for a table with no configured key and for a field missing from its list, so on a
    ''' default-key table every property reports False, even one named like the default key field.
    ''' </summary>
    Public Function fieldIsPrimaryKey(tableName As String, fieldName As String) As Boolean
        Dim fieldIsPrimary As Boolean = False
        Dim primaryFields As String() = Nothing
        If _primaryKeysByTable.TryGetValue(tableName, primaryFields) Then
            fieldIsPrimary = primaryFields.Contains(fieldName)
        End If
        Return fieldIsPrimary
    End Function
    ''' <summary>
    ''' Returns the mapped name, or the input unchanged when it has no entry, so any table name can
    ''' be passed through.
    ''' </summary>
    Public Function getPiTableName(sageTableName As String) As String
        Dim piTable As String = String.Empty
        If _piTableNamesBySageTableNames.TryGetValue(sageTableName, piTable) = False Then
            piTable = sageTableName
        End If
        Return piTable
    End Function
    ''' <summary>
    ''' True exactly when the table has no entry; the array is not checked, so an entry with an
    ''' empty array would count as a configured key, while createFieldList tests the list's text
    ''' instead.
    ''' </summary>
    Public Function hasDefaultPrimaryKey(tableName As String) As Boolean
        Dim primaryFields As String() = Nothing
        Return Not _primaryKeysByTable.TryGetValue(tableName, primaryFields)
    End Function
End Module
