' Migration that adds a non-nullable double column produtopreco to Produtoes, and whose Down drops
' that column again.
Imports System.Data.Entity.Migrations
Namespace Migrations
Public Partial Class IncluirPrecoProduto
    Inherits DbMigration

    Public Overrides Sub Up()
        AddColumn("dbo.Produtoes", "produtopreco", Function(c) c.Double(nullable := False))
    End Sub

    Public Overrides Sub Down()
        DropColumn("dbo.Produtoes", "produtopreco")
    End Sub
End Class
End Namespace
