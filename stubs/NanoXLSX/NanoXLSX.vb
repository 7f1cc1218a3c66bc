' Stand-in for the NanoXLSX package, which the package registry here does not serve. It holds
' only the members that src/miscelaneas.vb calls, and hands the writing and reading of the .xlsx
' files to MiniExcel.
Imports System.IO
Imports MiniExcelLibs
Public Class Cell
    Public Property Value As Object
End Class
Public Class Worksheet
    ''' <summary>
    ''' Células existentes, pelo endereço ("A1", "B1", ...)
    ''' </summary>
    Public ReadOnly Property Cells As New Dictionary(Of String, Cell)
    Dim Coluna As Integer
    Dim Linha As Integer = 1
    Public Sub AddNextCell(Valor As Object)
        Cells(Letras(Coluna) & Linha) = New Cell With {.Value = Valor}
        Coluna += 1
    End Sub
    Public Sub GoToNextRow()
        Coluna = 0
        Linha += 1
    End Sub
    ''' <summary>
    ''' Letras da coluna: 0 dá "A", 25 dá "Z", 26 dá "AA"
    ''' </summary>
    Friend Shared Function Letras(Coluna As Integer) As String
        Letras = ""
        Do
            Letras = ChrW(65 + Coluna Mod 26) & Letras
            Coluna = Coluna \ 26 - 1
        Loop While Coluna >= 0
    End Function
End Class
Public Class Workbook
    Public ReadOnly Property Worksheets As New List(Of Worksheet) From {New Worksheet}
    Dim NomePlanilha As String
    Public Sub New(FileName As String, SheetName As String)
        NomePlanilha = SheetName
    End Sub
    Public ReadOnly Property CurrentWorksheet As Worksheet
        Get
            Return Worksheets(0)
        End Get
    End Property
    Public Sub SaveAs(Caminho As String)
        Dim Colunas = 0, UltimaLinha = 0
        For Each Endereco In CurrentWorksheet.Cells.Keys
            Dim Letra = Endereco.TrimEnd("0123456789".ToCharArray)
            Dim Indice = 0
            For Each C In Letra
                Indice = Indice * 26 + AscW(C) - 64
            Next
            Colunas = Math.Max(Colunas, Indice)
            UltimaLinha = Math.Max(UltimaLinha, CInt(Endereco.Substring(Letra.Length)))
        Next
        ' MiniExcel puts the keys of the first row into the columns in order, so every row holds
        ' every column from "A" to the last one, and a missing cell is Nothing.
        Dim Linhas As New List(Of Dictionary(Of String, Object))
        For L = 1 To UltimaLinha
            Dim Linha As New Dictionary(Of String, Object)
            For C = 0 To Colunas - 1
                Dim Celula As Cell = Nothing
                CurrentWorksheet.Cells.TryGetValue(Worksheet.Letras(C) & L, Celula)
                Linha(Worksheet.Letras(C)) = Celula?.Value
            Next
            Linhas.Add(Linha)
        Next
        MiniExcel.SaveAs(Caminho, Linhas, printHeader:=False, sheetName:=NomePlanilha, overwriteFile:=True)
    End Sub
End Class
Namespace LowLevel
    Public Class XlsxReader
        Dim Fluxo As Stream
        Dim Livro As Workbook
        Public Sub New(Stream As Stream)
            Fluxo = Stream
        End Sub
        ''' <summary>
        ''' Lê a primeira planilha inteira; as linhas em branco mantêm a numeração das seguintes
        ''' </summary>
        Public Sub Read()
            Livro = New Workbook(Nothing, Nothing)
            Dim NumLinha = 0
            For Each Linha As IDictionary(Of String, Object) In MiniExcel.Query(Fluxo, useHeaderRow:=False)
                NumLinha += 1
                For Each Par In Linha
                    If Par.Value IsNot Nothing AndAlso Par.Value.ToString <> "" Then
                        Livro.CurrentWorksheet.Cells(Par.Key & NumLinha) = New Cell With {.Value = Par.Value}
                    End If
                Next
            Next
        End Sub
        Public Function GetWorkbook() As Workbook
            Return Livro
        End Function
    End Class
End Namespace
