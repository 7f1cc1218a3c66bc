''' <summary>
''' Exemplo: o primeiro argumento dá as colunas e cada um dos seguintes uma linha, com os valores
''' separados por vírgulas; a lista é salva em .xlsx e em CSV e os arquivos escolhidos são importados.
''' </summary>
Module Exemplo
    Sub Main(Args As String())
        Dim Lista As New ListView
        For Each Coluna In Args(0).Split(","c)
            Lista.Columns.Add(Coluna)
        Next
        For Each Linha In Args.Skip(1)
            Lista.Items.Add(New ListViewItem(Linha.Split(","c)))
        Next
        SalvarEx(Lista, True, "lista")
        SalvarCSV(Lista, True, True, "lista")
        For Each Linha In ImportarArquivos()
            Console.WriteLine(Linha)
        Next
    End Sub
End Module
