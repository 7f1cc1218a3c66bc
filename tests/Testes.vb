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
        P.StandardInput.Write($"for i in $(seq 100); do w=$(xdotool search --onlyvisible --name '^{Janela}$' 2>/dev/null | head -1); [ -n ""$w"" ] && break; sleep 0.2; done; [ -n ""$w"" ] || exit 1
sleep 0.5; xdotool windowfocus --sync $w
{If(Texto Is Nothing, "xdotool key Escape", $"xdotool key ctrl+a; xdotool type '{Texto}'; xdotool key Return")}")
        P.StandardInput.Close()
        Return P
    End Function
    Private Sub Aguardar(P As Process)
        If Not P.WaitForExit(30000) Then P.Kill()
        Assert.Equal(0, P.ExitCode)
    End Sub
    Private Function Importar(Texto As String, Optional RemoverDuplicados As Boolean = False) As String()
        Dim P = Responder("Open", Texto)
        Importar = ImportarArquivos(RemoverDuplicados:=RemoverDuplicados)
        Aguardar(P)
    End Function
    <Fact>
    Public Sub SalvarCSV_GravaCabecalhoELinhas_ListaVaziaRecusada()
        Dim Lista As New ListView
        Lista.Columns.Add("Nome") : Lista.Columns.Add("Idade") : Lista.Columns.Add("Cidade")
        Lista.Items.Add(New ListViewItem({"Ana", " ", "Porto"}))
        Lista.Items.Add(New ListViewItem({"Rui", "41", "Rio" & vbCrLf & "Grande"}))
        Dim P = Responder("Save As", $"{Pasta}/lista.csv")
        Assert.True(SalvarCSV(Lista, True, True, "lista"))
        Aguardar(P)
        Assert.Equal(String.Join(Environment.NewLine, "Nome,Idade,Cidade", "Ana,,Porto", "Rui,41,Rio Grande"), File.ReadAllText($"{Pasta}/lista.csv"))

        ' The message box's text is read from the open form, in the field where Mono keeps it.
        Dim Mensagem As Object = Nothing
        Dim Leitor As New Threading.Thread(Sub()
                                               For Espera = 1 To 200
                                                   Threading.Thread.Sleep(100)
                                                   For Each F As Form In Application.OpenForms
                                                       Mensagem = If(Mensagem, F.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(F))
                                                   Next
                                                   If Mensagem IsNot Nothing Then Exit For
                                               Next
                                           End Sub)
        Leitor.Start()
        P = Responder("DraleRen")
        Assert.False(SalvarCSV(New ListView, True, True))
        Aguardar(P)
        Leitor.Join()
        Assert.Equal("Lista Vazia?", Mensagem)
    End Sub
    <Fact>
    Public Sub SalvarEx_CabecalhoNaPrimeiraLinha_ExtensaoCompletada()
        Dim Lista As New ListView
        Lista.Columns.Add("Nome") : Lista.Columns.Add("Idade")
        Lista.Items.Add(New ListViewItem({"Ana", "30"}))
        Lista.Items.Add(New ListViewItem({"Rui", "41"}))
        Dim P = Responder("Save As", $"{Pasta}/lista")
        Assert.True(SalvarEx(Lista, True, "lista"))
        Aguardar(P)
        Assert.True(File.Exists($"{Pasta}/lista.Xlsx"))
        Assert.Equal({"Nome,Idade", "Ana,30", "Rui,41"}, Importar($"{Pasta}/lista.Xlsx"))
    End Sub
    <Fact>
    Public Sub ImportarArquivos_Xlsx_VirgulaCelulaVaziaLinhaEmBranco()
        Dim Linhas = {({"Nome", "Cidade", "Idade"}), ({"Ana", "Porto, PT", 30}), ({"Rui", Nothing, 41}), ({Nothing, Nothing, Nothing}), ({"Eva", "Rio", 22})}
        MiniExcelLibs.MiniExcel.SaveAs($"{Pasta}/dados.xlsx", Linhas.Select(Function(L) New Dictionary(Of String, Object) From {{"A", L(0)}, {"B", L(1)}, {"C", L(2)}}), printHeader:=False)
        Assert.Equal({"Nome,Cidade,Idade", "Ana,Porto; PT,30", "Rui,41"}, Importar($"{Pasta}/dados.xlsx"))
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
