''' <summary>
''' Read-only window that lists, for one S-5001 return, each contribution amount reported by eSocial
''' next to the payroll's amount for the same worker and value type.
''' </summary>
Public Class S5001Form

    ''' <summary>
    ''' Must be set before the form is shown; Load reads it once to fetch the rows.
    ''' </summary>
    Public idEsocial As String

    Private Sub S5001Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim business As New S5001Business
        Dim lista As List(Of S5001MontaGrid) = business.GerarGridDeConsulta(idEsocial)
        If Not IsNothing(lista) Then AlimentaGrid(lista)
    End Sub

    ''' <summary>
    ''' Columns are addressed by the names of the S5001MontaGrid properties. The codes that have a
    ''' description column beside them are hidden.
    ''' </summary>
    Private Sub AlimentaGrid(lista As List(Of S5001MontaGrid))
        Try
            pesquisaReciboGridView.Columns.Clear()
            pesquisaReciboGridControl.DataSource = lista
            pesquisaReciboGridControl.RefreshDataSource()
            pesquisaReciboGridView.RefreshData()

            pesquisaReciboGridView.OptionsFind.ClearFindOnClose = True
            pesquisaReciboGridView.OptionsView.ColumnAutoWidth = True

            Dim colunas = {"idEsocial", "cpf", "nrInsc", "codLotacao", "matricula", "codCateg", "indSimples", "indSimplesDescricao", "ind13", "ind13Descricao", "tpValor", "tpValorDescricao", "ValorEsocial", "ValorFolha"}
            Dim titulos = {"IDEsocial", "CPF", "CNPJ", "Cod Lotação", "Matricula", "Categoria", "indSimples", "Simples", "ind13", "13º", "tpValor", "Tipo Valor", "Valor Esocial", "Valor Folha"}
            For i = 0 To colunas.Length - 1
                pesquisaReciboGridView.Columns(colunas(i)).Caption = titulos(i)
                pesquisaReciboGridView.Columns(colunas(i)).OptionsColumn.AllowEdit = False
                pesquisaReciboGridView.Columns(colunas(i)).OptionsColumn.AllowMove = False
            Next
            pesquisaReciboGridView.Columns("tpValorDescricao").Width = 200
            For Each oculta In {"idEsocial", "indSimples", "ind13", "tpValor"}
                pesquisaReciboGridView.Columns(oculta).Visible = False
            Next
        Catch ex As Exception
        End Try
    End Sub
End Class
