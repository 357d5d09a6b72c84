' Migration settings for Contexto that turn off automatic migrations and add no seed data.
Imports System.Data.Entity.Migrations

Namespace Migrations
Friend NotInheritable Class Configuration
    Inherits DbMigrationsConfiguration(Of Contexto)

    Public Sub New()
        AutomaticMigrationsEnabled = False
    End Sub

    Protected Overrides Sub Seed(context As EF_Migrations.Contexto)
    End Sub
End Class
End Namespace
