' Entity Framework context that exposes stored Produto rows as the Produtos set.
Imports System.Data.Entity

Public Class Contexto : Inherits DbContext
    Public Property Produtos As DbSet(Of Produto)

End Class
