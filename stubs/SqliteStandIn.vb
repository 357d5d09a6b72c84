' Stand-in for SQL Server, which can't be had here: it hands EF6 on to the served SQLite provider
' (System.Data.SQLite.EF6) and adds what that provider lacks: a database that exists only once its
' file does, and the SQL for the migrations' operations.
Public Class SqliteConfiguration : Inherits DbConfiguration
    Public Sub New()
        SetProviderFactory("System.Data.SQLite", SQLiteFactory.Instance)
        SetProviderServices("System.Data.SQLite", New SqliteServices)
        SetMigrationSqlGenerator("System.Data.SQLite", Function() New SqliteMigrationSqlGenerator)
    End Sub
End Class

Public Class SqliteServices : Inherits DbProviderServices
    Friend Shared ReadOnly Inner As DbProviderServices = CType(EF6.SQLiteProviderFactory.Instance, IServiceProvider).GetService(GetType(DbProviderServices))

    Protected Overrides Function CreateDbCommandDefinition(manifest As DbProviderManifest, tree As DbCommandTree) As DbCommandDefinition
        Return Inner.CreateCommandDefinition(manifest, tree)
    End Function

    Protected Overrides Function GetDbProviderManifestToken(connection As DbConnection) As String
        Return Inner.GetProviderManifestToken(connection)
    End Function

    Protected Overrides Function GetDbProviderManifest(token As String) As DbProviderManifest
        Return Inner.GetProviderManifest(token)
    End Function

    Protected Overrides Function DbDatabaseExists(connection As DbConnection, timeout As Integer?, items As StoreItemCollection) As Boolean
        ' A database counts as existing exactly when a file sits at the connection's Data Source
        ' path, whereas SQL Server's provider services ask the server instead.
        Return File.Exists(New SQLiteConnectionStringBuilder(connection.ConnectionString).DataSource)
    End Function

    Protected Overrides Sub DbCreateDatabase(connection As DbConnection, timeout As Integer?, items As StoreItemCollection)
        SQLiteConnection.CreateFile(New SQLiteConnectionStringBuilder(connection.ConnectionString).DataSource)
    End Sub
End Class

Public Class SqliteMigrationSqlGenerator : Inherits MigrationSqlGenerator
    Public Overrides Function Generate(operations As IEnumerable(Of MigrationOperation), token As String) As IEnumerable(Of MigrationStatement)
        ProviderManifest = SqliteServices.Inner.GetProviderManifest(token)
        Return operations.SelectMany(AddressOf Statements).Select(Function(s) New MigrationStatement With {.Sql = s}).ToList()
    End Function

    Private Iterator Function Statements(operation As MigrationOperation) As IEnumerable(Of String)
        If TypeOf operation Is CreateTableOperation Then
            Dim table As CreateTableOperation = operation
            Dim columns = table.Columns.Select(AddressOf ColumnSql).ToList()
            If Not table.Columns.Any(Function(c) c.IsIdentity) Then columns.Add("PRIMARY KEY ([" & String.Join("], [", table.PrimaryKey.Columns) & "])")
            Yield $"CREATE TABLE {TableName(table.Name)} ({String.Join(", ", columns)})"
        ElseIf TypeOf operation Is AddColumnOperation Then
            Dim add As AddColumnOperation = operation
            Yield $"ALTER TABLE {TableName(add.Table)} ADD COLUMN {ColumnSql(add.Column)}" & If(add.Column.IsNullable = False, " DEFAULT " & Literal(add.Column.ClrDefaultValue), "")
        ElseIf TypeOf operation Is DropColumnOperation Then
            Dim drop As DropColumnOperation = operation
            Yield $"ALTER TABLE {TableName(drop.Table)} DROP COLUMN [{drop.Name}]"
        ElseIf TypeOf operation Is DropTableOperation Then
            Yield "DROP TABLE " & TableName(CType(operation, DropTableOperation).Name)
        ElseIf TypeOf operation Is HistoryOperation Then
            For Each tree In CType(operation, HistoryOperation).CommandTrees
                ' A migration statement carries no parameters: their values go into the text, escaped.
                Dim command = SqliteServices.Inner.CreateCommandDefinition(ProviderManifest, tree).CreateCommand()
                Dim sql = command.CommandText
                For Each parameter In command.Parameters.Cast(Of DbParameter)()
                    sql = sql.Replace(parameter.ParameterName, Literal(parameter.Value))
                Next
                Yield sql
            Next
        Else
            ' Any operation not handled above, such as an index, foreign key, rename or column
            ' change, throws here, whereas SQL Server's generator emits SQL for those.
            Throw New NotSupportedException(operation.GetType().Name)
        End If
    End Function

    Private Shared Function TableName(name As String) As String
        ' Every "dbo." is removed and the table keeps no schema, unlike SQL Server, which keeps
        ' schema-qualified table names.
        Return "[" & name.Replace("dbo.", "") & "]"
    End Function

    Private Function ColumnSql(column As ColumnModel) As String
        If column.IsIdentity Then Return $"[{column.Name}] INTEGER PRIMARY KEY AUTOINCREMENT"
        Return $"[{column.Name}] {ProviderManifest.GetStoreType(column.TypeUsage).EdmType.Name}" & If(column.IsNullable = False, " NOT NULL", "")
    End Function

    Private Shared Function Literal(value As Object) As String
        If TypeOf value Is String Then Return "'" & value.Replace("'", "''") & "'"
        If TypeOf value Is Byte() Then Return "X'" & Convert.ToHexString(value) & "'"
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function
End Class
