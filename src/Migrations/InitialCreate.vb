' Initial migration that creates Produtoes with an identity integer key produtoid and a string
' column produtonome; Down drops the whole table.
Imports System.Data.Entity.Migrations
Namespace Migrations
Public Partial Class InitialCreate
    Inherits DbMigration

    Public Overrides Sub Up()
        CreateTable(
            "dbo.Produtoes",
            Function(c) New With
                {
                    .produtoid = c.Int(nullable := False, identity := True),
                    .produtonome = c.String()
                }) _
            .PrimaryKey(Function(t) t.produtoid)
    End Sub

    Public Overrides Sub Down()
        DropTable("dbo.Produtoes")
    End Sub
End Class
End Namespace
