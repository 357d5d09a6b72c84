' Console entry point that adds two products through Contexto, saves both in one call, and prints
' either success or the exception message.
Imports System.Data.Entity
Module Module1
    Sub Main()
        Try
            Using ctx As New Contexto
                Dim produto1 As New Produto With {.produtonome = "NoteBook Core i5"}
                ctx.Produtos.Add(produto1)

                Dim produto2 As New Produto With {.produtonome = "Mouse Ótico 800 dpi"}
                ctx.Produtos.Add(produto2)

                ' Both inserts are sent here, and each produtopreco is saved as 0 because it is
                ' never set.
                ctx.SaveChanges()
                Console.WriteLine(" Banco de dados e tabelas cridas com sucesso")
            End Using
        Catch ex As Exception
            Console.WriteLine(" Erro : " & ex.Message)
        End Try
        Console.ReadKey()
    End Sub
End Module
