' Exports the rows of a ListView to an .xlsx workbook or to a comma-separated text file, and
' imports the lines of one or more CSV, TXT or XLSX files that the user picks. Each file dialog
' runs on its own thread set to the single-threaded apartment, which the WinForms dialogs require.
' Export hands that thread either the ListView or a StringBuilder that is already filled. Import
' passes its options, its result and any error through the module fields Import, RD, Filtros and
' ExImp. ImportarArquivos always waits for its thread, while the export functions wait only when
' Join is True.
Imports System.IO
Imports System.Threading
Imports System.Text
Imports NanoXLSX
Public Module Miscelaneas
    ''' <summary>
    ''' Salva um Listview para um arquivo
    ''' </summary>
    ''' <param name="SeguidoresLst">Lista a ser exportada</param>
    ''' <param name="NomePadrão">Nome padrão do arquivo</param>
    ''' <param name="Join">Será aguardado até que seja finalizada a tarefa?</param><returns></returns>
    Public Function SalvarEx(ByVal SeguidoresLst As ListView, Optional Join As Boolean = False, Optional NomePadrão As String = "") As Boolean
        Try
            ' The save dialog and the writing both run on this new thread. Without Join this
            ' function returns at once, so True only means the thread started, not that a file was
            ' written.
            Dim Tarefa As New Thread(Sub() SalvarExT(SeguidoresLst, NomePadrão))
            Tarefa.SetApartmentState(ApartmentState.STA)
            Tarefa.Start()
            If Join Then
                Tarefa.Join()
            End If
            Return True
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs on the STA thread and reads the ListView from it, so the control must still exist when
    ''' the user confirms the dialog.
    ''' </summary>
    Private Sub SalvarExT(SLst As ListView, NomePdr As String)
        Dim Salvar = New SaveFileDialog()
        Salvar.FileName = NomePdr
        Salvar.Filter = "*.Xlsx|*.Xlsx"
        If Salvar.ShowDialog() = DialogResult.OK Then
            ' The extension test ignores case, so "a.XLSX" is kept as it is, while "a" becomes
            ' "a.Xlsx".
            If Not Salvar.FileName.ToLower.EndsWith(".xlsx") Then
                Salvar.FileName &= ".Xlsx"
            End If
            ' The workbook name is the part of the path after the last backslash, and its one
            ' sheet is named "Pasta1".
            Dim book As New Workbook(Salvar.FileName.Split("\"c).Last, "Pasta1")
            ' The first row holds the column headers, and each ListView item then becomes one row
            ' below it. SubItems includes the item's own text at index 0, so that text lands in
            ' the first column.
            For Each Column In SLst.Columns
                book.CurrentWorksheet.AddNextCell(Column.text)
            Next
            book.CurrentWorksheet.GoToNextRow()
            For Each item As ListViewItem In SLst.Items
                For Each SubItem In item.SubItems
                    book.CurrentWorksheet.AddNextCell(SubItem.text)
                Next
                book.CurrentWorksheet.GoToNextRow()
            Next
            Try
                book.SaveAs(Salvar.FileName)
            Catch ex As Exception
                MsgBox($"Erro ao salvar: {ex.Message}")
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Salva um Listview para um arquivo
    ''' </summary>
    ''' <param name="SeguidoresLst">Lista a ser exportada</param>
    ''' <param name="NomePadrão">Nome padrão do arquivo</param>
    ''' <param name="Join">Será aguardado até que seja finalizada a tarefa?</param><returns></returns>
    Public Function SalvarCSV(ByVal SeguidoresLst As ListView, Optional Cabeçalho As Boolean = False, Optional Join As Boolean = False, Optional NomePadrão As String = "") As Boolean
        Try
            ' An empty list shows a message and returns False before any dialog opens. The header
            ' alone is never exported.
            If SeguidoresLst.Items.Count > 0 Then
                ' The whole text is built on the calling thread, and only the finished
                ' StringBuilder goes to the dialog thread.
                Dim SB As New StringBuilder
                Dim Linha = ""
                If Cabeçalho Then
                    For Each Column In SeguidoresLst.Columns
                        Linha += CampoCSV(Column.text) + ","
                    Next
                    ' Each field was followed by a comma, so the last one is removed. For example,
                    ' fields a and b give "a,b," and then "a,b".
                    If Linha.EndsWith(",") Then
                        Linha = Linha.Remove(Linha.Length - 1)
                    End If
                    SB.Append(Linha)
                    SB.AppendLine()
                End If
                For Each item As ListViewItem In SeguidoresLst.Items
                    Linha = ""
                    For Each SubItem In item.SubItems
                        ' A blank or whitespace-only value becomes an empty field and is not
                        ' quoted. For example, values "a", "  " and "b,c" give: a,,"b,c".
                        If SubItem.text.trim = String.Empty Then
                            Linha &= ","
                        Else
                            Linha += CampoCSV(SubItem.text) + ","
                        End If
                    Next
                    If Linha.EndsWith(",") Then
                        Linha = Linha.Remove(Linha.Length - 1)
                    End If
                    SB.Append(Linha)
                    SB.AppendLine()
                Next
                Try
                    Dim Tarefa As New Thread(Sub() SalvarCSVT(SB, NomePadrão))
                    Tarefa.SetApartmentState(ApartmentState.STA)
                    Tarefa.Start()
                    If Join Then
                        Tarefa.Join()
                    End If
                Catch ex As Exception
                    MsgBox($"Erro ao salvar: {ex.Message}")
                End Try
                Return True
            Else
                MsgBox("Lista Vazia?")
                Return False
            End If
        Catch ex As Exception
            MsgBox($"Erro ao salvar: {ex.Message}")
            Return False
        End Try
    End Function
    Private Sub SalvarCSVT(SB As StringBuilder, NomePdr As String)
        Dim Salvar = New SaveFileDialog()
        Salvar.FileName = NomePdr
        Salvar.Filter = "*.txt;*.csv|*.txt;*.csv"
        If Salvar.ShowDialog() = DialogResult.OK Then
            Try
                Dim str = New StreamWriter(Salvar.FileName)
                ' TrimEnd drops the line break added after the last row, so the file does not end
                ' with an empty line.
                str.Write(SB.ToString.TrimEnd())
                str.Close()
                str.Dispose()
            Catch ex As Exception
                MsgBox($"Erro ao salvar: {ex.Message}")
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Valor de uma célula do CSV: quebras de linha viram espaço, e um valor com vírgula ou aspas
    ''' vai entre aspas, com as aspas dobradas
    ''' </summary>
    Private Function CampoCSV(Texto As String) As String
        ' CRLF is replaced first so that it becomes a single space rather than two.
        Texto = Texto.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")
        ' For example, say "hi" becomes "say ""hi""", and 1,5 becomes "1,5".
        If Texto.Contains(",") Or Texto.Contains("""") Then
            Texto = """" & Texto.Replace("""", """""") & """"
        End If
        Return Texto
    End Function
    Dim Import() As String
    Dim RD As Boolean
    Dim Filtros As String
    Dim ExImp As Exception = Nothing
    ''' <summary>
    ''' Importa uma lista de arquivos CSV ou TXT
    ''' </summary>
    ''' <param name="Filtro">Filtro de importação</param>
    ''' <param name="RemoverDuplicados">Remover items duplicados</param><returns></returns>
    Public Function ImportarArquivos(Optional Filtro As String = "CSV, TXT ou XLSX|*.csv;*.txt;*.xlsx", Optional RemoverDuplicados As Boolean = False) As String()
        RD = RemoverDuplicados
        Filtros = Filtro
        ' Import is reset to a single empty entry, and that is what the caller gets back if the
        ' dialog is cancelled.
        Import = Split("", "|")
        Dim Tarefa As New Thread(AddressOf ImportarArquivosT)
        Tarefa.SetApartmentState(ApartmentState.STA)
        Tarefa.Start()
        Tarefa.Join()
        ' An error raised on the dialog thread is stored in ExImp and thrown again here on the
        ' caller's thread. ExImp is cleared first so that the next call does not throw it again.
        If Not IsNothing(ExImp) Then
            Dim ex As Exception = ExImp
            ExImp = Nothing
            Throw ex
        End If
        Return Import
    End Function
    Private Sub ImportarArquivosT()
        Try
            Dim Abrir = New OpenFileDialog() With {.Filter = Filtros, .Multiselect = True}
            Dim Pre As New List(Of String)
            If Abrir.ShowDialog() = DialogResult.OK Then
                For Each Arquivo In Abrir.FileNames
                    ' Only the first worksheet of a workbook is read, one row at a time from row
                    ' 1, and each row becomes a comma-joined line.
                    If Arquivo.ToLower.EndsWith(".xlsx") Then
                        Dim FRs As New MemoryStream(File.ReadAllBytes(Arquivo))
                        Dim XLSXL As New NanoXLSX.LowLevel.XlsxReader(FRs)
                        XLSXL.Read()
                        Dim WBs As NanoXLSX.Workbook = XLSXL.GetWorkbook()
                        Dim StartRow As Integer = 1
                        Dim WSs As Worksheet = WBs.Worksheets(0)
                        Dim ColumnSelect() As String = {"A", "B", "C", "D", "E", "F", "G", "H", "I"}
                        ' The file was read whole into memory above, so it is not left open when
                        ' Read throws.
                        FRs.Close()
                        Do
                            Dim linha As String = ""
                            For CIndex = 0 To 8
                                Try
                                    ' A missing cell throws and is skipped. The next value gets its
                                    ' separators too, so it keeps its column.
                                    Dim cell As NanoXLSX.Cell = WSs.Cells($"{ColumnSelect(CIndex)}{StartRow}")
                                    ' The number of commas added is the column index minus the
                                    ' commas already in the line. For example, if A holds x, B is
                                    ' missing and C holds y, then C adds 2 - 0 = 2 commas, giving
                                    ' "x,,y". Commas inside values become semicolons so the count
                                    ' stays right.
                                    linha &= $"{New String(","c, CIndex - linha.Count(Function(Car) Car = ","c))}{cell.Value.ToString.Replace(",", ";")}"
                                Catch ex As Exception
                                    Debug.WriteLine(ex)
                                End Try
                            Next
                            ' A row with none of its nine cells present ends reading that
                            ' workbook, so rows after the first empty row are not imported.
                            If linha = "" Then
                                Exit Do
                            Else
                                ' Rows from a workbook are checked against every line gathered so
                                ' far, including lines from files read earlier.
                                If RD And Not Pre.Contains(linha) Then
                                    Pre.Add(linha)
                                ElseIf Not RD Then
                                    Pre.Add(linha)
                                End If
                            End If
                            StartRow += 1
                        Loop
                    Else
                        Dim str = New StreamReader(Arquivo)
                        Dim S = str.ReadToEnd()
                        str.Close()
                        ' Lines of a text file are checked only against earlier lines of the same
                        ' file, because PreL starts empty for each file.
                        If RD Then
                            ' Splits at CRLF, CR or LF, so each line is compared without its break.
                            Dim Linhas = S.Split({vbCrLf, vbCr, vbLf}, StringSplitOptions.None)
                            Dim PreL As New List(Of String)
                            For Each ln In Linhas
                                Dim Existe As Boolean = False
                                Try
                                    For Each l2 In PreL
                                        If l2 = ln Then
                                            Existe = True
                                        End If
                                    Next
                                Catch
                                End Try
                                If Not Existe Then
                                    PreL.Add(ln)
                                End If
                            Next
                            Pre.AddRange(PreL)
                        Else
                            ' A file that ends with a line break gives one last empty entry.
                            Pre.AddRange(S.Split({vbCrLf, vbCr, vbLf}, StringSplitOptions.None))
                        End If
                    End If
                Next
                ' Trimming happens after duplicates are removed, so two lines that differ only in
                ' surrounding spaces both stay in the result.
                Import = Pre.ToArray
                Dim Indice = 0
                For Each L In Import
                    Import(Indice) = L.TrimEnd.TrimStart
                    Indice += 1
                Next
            End If
        Catch ex As Exception
            ExImp = ex
        End Try
    End Sub
End Module
