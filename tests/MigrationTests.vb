''' <summary>
''' Checks the migrations and the built program end to end against one SQLite file in a temporary
''' folder made for each test instance. Migrate drives DbMigrator through the project's
''' Configuration aimed at that file, RunProgram starts the built assembly in that folder, and Query
''' reads rows back as one string. The tests apply, revert and reapply migrations, with program runs
''' in between, and compare those strings.
''' </summary>
Public Class MigrationTests
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory().FullName
    Private ReadOnly Database As String = Path.Combine(Folder, "produtos.db")

    ' Runs the built program as a user does, in a terminal in the database's folder, and sends it a key.
    Private Function RunProgram() As String
        ' script runs the dotnet command in a pseudo-terminal, quietly (-q), passing back the
        ' child's exit code (-e) and sending its typescript to /dev/null, so the program gets a
        ' terminal as it would for a user.
        Dim start As New ProcessStartInfo("script", {"-qec", "dotnet " & GetType(EF_Migrations.Contexto).Assembly.Location, "/dev/null"}) With {
            .WorkingDirectory = Folder, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using program = Process.Start(start)
            ' The key is sent and input closed before output is read, so a program waiting on a
            ' key gets it, and ReadToEnd returns once output ends.
            program.StandardInput.Write("x")
            program.StandardInput.Close()
            Return program.StandardOutput.ReadToEnd()
        End Using
    End Function

    ' Migrates the database the way EF's tool does, through the project's own Configuration.
    Private Sub Migrate(Optional target As String = Nothing)
        Dim configuration As New EF_Migrations.Migrations.Configuration With {.TargetDatabase = New DbConnectionInfo("Data Source=" & Database, "System.Data.SQLite")}
        ' A target of Nothing migrates to the latest migration, a name such as "InitialCreate"
        ' moves to that one, and "0" reverts all.
        Call New DbMigrator(configuration).Update(target)
    End Sub

    Private Function Query(sql As String) As String
        Using connection As New SQLiteConnection("Data Source=" & Database)
            connection.Open()
            Dim rows As New List(Of String)
            Using reader = New SQLiteCommand(sql, connection).ExecuteReader()
                While reader.Read()
                    ' Columns are joined by "|" and rows by ";", so id 1 and name "NoteBook Core
                    ' i5" give "1|NoteBook Core i5", and no rows give "".
                    rows.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader(i))))
                End While
            End Using
            Return String.Join(";", rows)
        End Using
    End Function

    <Fact>
    Public Sub ProgramCreatesTheDatabaseThroughBothMigrationsAndAddsItsProductsOnEachRun()
        Assert.Contains(" Banco de dados e tabelas cridas com sucesso", RunProgram())
        Assert.Equal("201208261552176_InitialCreate;201208261702089_IncluirPrecoProduto", Query("select MigrationId from __MigrationHistory"))
        Assert.Contains(" Banco de dados e tabelas cridas com sucesso", RunProgram())
        Assert.Equal("NoteBook Core i5|0;Mouse Ótico 800 dpi|0;NoteBook Core i5|0;Mouse Ótico 800 dpi|0", Query("select produtonome, produtopreco from Produtoes"))
    End Sub

    <Fact>
    Public Sub UpdateAppliesBothMigrations()
        Migrate()
        Assert.Equal("produtoid;produtonome;produtopreco", Query("select name from pragma_table_info('Produtoes')"))
        Assert.Equal("201208261552176_InitialCreate;201208261702089_IncluirPrecoProduto", Query("select MigrationId from __MigrationHistory"))
    End Sub

    <Fact>
    Public Sub RevertToInitialCreateDropsThePriceAndKeepsTheProductsThatUpdateThenPricesAt0()
        Migrate()
        RunProgram()
        Migrate("InitialCreate")
        Assert.Equal("1|NoteBook Core i5;2|Mouse Ótico 800 dpi", Query("select * from Produtoes"))
        Assert.Equal("201208261552176_InitialCreate", Query("select MigrationId from __MigrationHistory"))
        ' Migrating up again re-adds the column to existing rows, which read 0.
        Migrate()
        Assert.Equal("1|NoteBook Core i5|0;2|Mouse Ótico 800 dpi|0", Query("select * from Produtoes"))
    End Sub

    <Fact>
    Public Sub RevertAllDropsTheTables()
        Migrate()
        ' The target "0" reverts every migration, so both the products table and the history table
        ' are expected to be gone.
        Migrate("0")
        Assert.Equal("", Query("select name from sqlite_master where name in ('Produtoes', '__MigrationHistory')"))
    End Sub

    <Fact>
    Public Sub ProgramPrintsTheErrorOnADatabaseThatDoesNotMatchTheModel()
        Migrate("InitialCreate")
        ' With only InitialCreate applied, the database lacks the price column the model has, so
        ' the program is expected to print the model-changed error.
        Assert.Contains(" Erro : The model backing the 'Contexto' context has changed", RunProgram())
    End Sub
End Class
