''' <summary>
''' Testes das chamadas públicas; os diálogos são respondidos com xdotool, como um usuário faria
''' </summary>
Public Class Testes
    ReadOnly Pasta As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    ''' <summary>
    ''' Espera a janela de nome Janela e digita Texto com Enter; sem Texto, aperta Esc
    ''' </summary>
    Private Function Responder(Janela As String, Optional Texto As String = Nothing) As Process
        Dim P = Process.Start(New ProcessStartInfo("bash", "-s") With {.UseShellExecute = False, .RedirectStandardInput = True})
        ' The search is repeated, since xdotool stops when a window goes away while it looks at it.
        P.StandardInput.Write($"for i in $(seq 100); do w=$(xdotool search --maxdepth 1 --onlyvisible --name '^{Janela}$' 2>/dev/null | head -1); [ -n ""$w"" ] && break; sleep 0.2; done; [ -n ""$w"" ] || exit 1
sleep 0.5; xdotool windowfocus --sync $w
{If(Texto Is Nothing, "xdotool key Escape", $"xdotool key ctrl+a; xdotool type '{Texto}'; xdotool key Return")}")
        P.StandardInput.Close()
        Return P
    End Function
    Private Sub Aguardar(P As Process)
        If Not P.WaitForExit(30000) Then P.Kill()
        Assert.Equal(0, P.ExitCode)
    End Sub
    ''' <summary>
    ''' Faz a Chamada e devolve o texto da última caixa de mensagem que ela mostra, lido do
    ''' formulário aberto, no campo em que o Mono o guarda
    ''' </summary>
    Private Function Mensagem(Chamada As Action) As Object
        Dim Texto As Object = Nothing, Feito = False
        Dim Leitor As New Threading.Thread(Sub()
                                               Do Until Feito
                                                   Threading.Thread.Sleep(50)
                                                   Try
                                                       For Each F As Form In Application.OpenForms
                                                           Texto = If(F.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(F), Texto)
                                                       Next
                                                   Catch ' The forms changed while they were read; they are read again.
                                                   End Try
                                               Loop
                                           End Sub)
        Leitor.Start()
        Chamada()
        Feito = True
        Leitor.Join()
        Return Texto
    End Function
    ''' <summary>
    ''' Salva pela Chamada sobre o arquivo Nome, que fica aberto e travado, e devolve a mensagem mostrada
    ''' </summary>
    Private Function SalvarTravado(Nome As String, Chamada As Action) As Object
        Using Trava As New FileStream($"{Pasta}/{Nome}", FileMode.Create, FileAccess.ReadWrite, FileShare.None)
            ' The dialog asks before it replaces the file ("Save"); then the error is shown.
            Dim Ps = {Responder("Save As", $"{Pasta}/{Nome}"), Responder("Save", ""), Responder("DraleRen")}
            SalvarTravado = Mensagem(Chamada)
            Array.ForEach(Ps, AddressOf Aguardar)
        End Using
    End Function
    Private Function Importar(Texto As String, Optional RemoverDuplicados As Boolean = False) As String()
        Dim P = Responder("Open", Texto)
        Importar = ImportarArquivos(RemoverDuplicados:=RemoverDuplicados)
        Aguardar(P)
    End Function
    <Fact>
    Public Sub SalvarCSV_GravaCabecalhoELinhas_ListaVaziaEArquivoTravado()
        Dim Lista As New ListView
        Lista.Columns.Add("Nome") : Lista.Columns.Add("Idade") : Lista.Columns.Add("Cidade")
        Lista.Items.Add(New ListViewItem({"Ana", " ", "Porto, PT"}))
        Lista.Items.Add(New ListViewItem({"Rui", "41", "Rio" & vbCrLf & "Grande" & vbLf & "do Sul"}))
        Dim P = Responder("Save As", $"{Pasta}/lista.csv")
        Assert.True(SalvarCSV(Lista, True, True, "lista"))
        Aguardar(P)
        Assert.Equal(String.Join(Environment.NewLine, "Nome,Idade,Cidade", "Ana,,""Porto, PT""", "Rui,41,Rio Grande do Sul"), File.ReadAllText($"{Pasta}/lista.csv"))

        P = Responder("DraleRen")
        Assert.Equal("Lista Vazia?", Mensagem(Sub() Assert.False(SalvarCSV(New ListView, True, True))))
        Aguardar(P)
        Assert.StartsWith("Erro ao salvar", SalvarTravado("travado.csv", Sub() SalvarCSV(Lista, Join:=True)))
    End Sub
    <Fact>
    Public Sub SalvarEx_CabecalhoNaPrimeiraLinha_ExtensaoCompletada_ArquivoTravado()
        Dim Lista As New ListView
        Lista.Columns.Add("Nome") : Lista.Columns.Add("Idade")
        Lista.Items.Add(New ListViewItem({"Ana", "30"}))
        Lista.Items.Add(New ListViewItem({"Rui", "41"}))
        Dim P = Responder("Save As", $"{Pasta}/lista")
        Assert.True(SalvarEx(Lista, True, "lista"))
        Aguardar(P)
        Assert.True(File.Exists($"{Pasta}/lista.Xlsx"))
        Assert.Equal({"Nome,Idade", "Ana,30", "Rui,41"}, Importar($"{Pasta}/lista.Xlsx"))
        Assert.StartsWith("Erro ao salvar", SalvarTravado("travado.Xlsx", Sub() SalvarEx(Lista, True)))
    End Sub
    <Fact>
    Public Sub ImportarArquivos_Xlsx_VirgulaCelulaVaziaLinhaEmBranco()
        Dim Linhas = {({"Nome", "Cidade", "Idade"}), ({"Ana", "Porto, PT", 30}), ({"Rui", Nothing, 41}), ({Nothing, Nothing, Nothing}), ({"Eva", "Rio", 22})}
        MiniExcelLibs.MiniExcel.SaveAs($"{Pasta}/dados.xlsx", Linhas.Select(Function(L) New Dictionary(Of String, Object) From {{"A", L(0)}, {"B", L(1)}, {"C", L(2)}}), printHeader:=False)
        Assert.Equal({"Nome,Cidade,Idade", "Ana,Porto; PT,30", "Rui,,41"}, Importar($"{Pasta}/dados.xlsx"))
    End Sub
    <Fact>
    Public Sub ImportarArquivos_Texto_QuebrasDeLinhaDuplicadosECancelar()
        File.WriteAllText($"{Pasta}/a.csv", "a,1" & vbCrLf & "b,2" & vbCrLf & "a,1" & vbCrLf)
        File.WriteAllText($"{Pasta}/b.csv", "p,1" & vbLf & "q,2" & vbLf)
        Dim Arquivos = $"""{Pasta}/a.csv"" ""{Pasta}/b.csv"""
        Assert.Equal({"a,1", "b,2", "a,1", "", "p,1", "q,2", ""}, Importar(Arquivos))
        Assert.Equal({"a,1", "b,2", "", "p,1", "q,2", ""}, Importar(Arquivos, True))
        Assert.Equal({""}, Importar(Nothing))
    End Sub
End Class
