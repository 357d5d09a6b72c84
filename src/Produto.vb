''' <summary>
''' Product entity stored in Produtoes and keyed by the database-generated produtoid.
''' </summary>
Public Class Produto
   Public Property produtoid As Integer
   Public Property produtonome As String
    Public Property produtopreco As Double

End Class
