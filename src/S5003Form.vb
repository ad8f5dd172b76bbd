Imports System.Data.SqlClient
Imports System.Security

Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository

Public Class S5003Form

    ''' <summary>
    ''' Identifier that the Load handler passes to the query, so callers must set it before the form
    ''' is shown; if it is not set, the query receives Nothing.
    ''' </summary>
    Public idEsocial As String

    ''' <summary>
    ''' Binds the given rows to the grid, then captions, sizes and hides the generated columns by
    ''' position, from index 0 through 18.
    ''' </summary>
    Private Sub AlimentaGrid(listaProtocolo As List(Of S5003MontaGrid))



        Try


            ' Removes every existing column and unbinds the data first, so that binding the list
            ' below makes the grid build a fresh column set from the row type's public properties
            ' instead of keeping columns from an earlier call.
            pesquisaReciboGridView.Columns.Clear()
            pesquisaReciboGridControl.DataSource = Nothing
            pesquisaReciboGridControl.RefreshDataSource()
            Me.pesquisaReciboGridView.RefreshData()

            ' Once the list is bound, the view generates one column per property of
            ' S5003MontaGrid, in property order, and the index-based settings below depend on that
            ' order.
            pesquisaReciboGridControl.DataSource = listaProtocolo
            pesquisaReciboGridControl.RefreshDataSource()
            Me.pesquisaReciboGridView.RefreshData()

            ' Closing the find panel also clears its search text, so a filter does not stay on the
            ' rows after the panel is hidden.
            Me.pesquisaReciboGridView.OptionsFind.ClearFindOnClose = True
            ' With auto width on, the grid stretches columns to fill the view, so the Width values
            ' below set each column's share of the space rather than a fixed pixel size.
            pesquisaReciboGridView.OptionsView.ColumnAutoWidth = True

            ' Each block addresses a column by its position and sets its caption by hand. If a
            ' property is added, removed or reordered in the row type, captions land on the wrong
            ' data. If there are fewer than 19 columns, the lookup throws, the catch below drops
            ' the exception, and the remaining columns keep their default settings.
            Dim i As Integer = 0
            ' Columns 0 to 3 are hidden, so the data stays bound to each row without being shown;
            ' their AllowEdit setting has no effect while they are not visible.
            pesquisaReciboGridView.Columns(i).Caption = "IDEsocial"
            pesquisaReciboGridView.Columns(i).Width = 50
            pesquisaReciboGridView.Columns(i).Visible = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = True
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False

            i += 1
            pesquisaReciboGridView.Columns(i).Caption = "perApur"
            pesquisaReciboGridView.Columns(i).Width = 50
            pesquisaReciboGridView.Columns(i).Visible = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = True
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False

            i += 1
            pesquisaReciboGridView.Columns(i).Caption = "indApuracao"
            pesquisaReciboGridView.Columns(i).Width = 50
            pesquisaReciboGridView.Columns(i).Visible = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = True
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False

            i += 1
            pesquisaReciboGridView.Columns(i).Caption = "cpf"
            pesquisaReciboGridView.Columns(i).Width = 50
            pesquisaReciboGridView.Columns(i).Visible = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = True
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False

            i += 1
            ' CNPJ is the first visible column, and all visible columns from here on are
            ' read-only.
            pesquisaReciboGridView.Columns(i).Caption = "CNPJ"
            pesquisaReciboGridView.Columns(i).Width = 50
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False

            i += 1
            pesquisaReciboGridView.Columns(i).Caption = "Cod Lotação"
            pesquisaReciboGridView.Columns(i).Width = 40
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False

            i += 1
            pesquisaReciboGridView.Columns(i).Caption = "tpLotacao"
            pesquisaReciboGridView.Columns(i).Width = 50
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False

            i += 1
            pesquisaReciboGridView.Columns(i).Caption = "Matricula"
            pesquisaReciboGridView.Columns(i).Width = 50
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False

            i += 1
            pesquisaReciboGridView.Columns(i).Caption = "codCateg"
            pesquisaReciboGridView.Columns(i).Width = 35
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False

            i += 1
            pesquisaReciboGridView.Columns(i).Caption = "tpRegTrab"
            pesquisaReciboGridView.Columns(i).Width = 50
            pesquisaReciboGridView.Columns(i).Visible = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False

            i += 1
            pesquisaReciboGridView.Columns(i).Caption = "TpReg TrabDescricao"
            pesquisaReciboGridView.Columns(i).Width = 65
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False

            i += 1
            ' The code-valued columns "tp Valor" and "ind Incid" are hidden with zero width, and
            ' each is followed by a visible description column that is shown in its place.
            pesquisaReciboGridView.Columns(i).Caption = "tp Valor"
            pesquisaReciboGridView.Columns(i).Width = 0
            pesquisaReciboGridView.Columns(i).Visible = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False

            i += 1
            pesquisaReciboGridView.Columns(i).Caption = "TpValor Descricao"
            pesquisaReciboGridView.Columns(i).Width = 65
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False

            i += 1
            pesquisaReciboGridView.Columns(i).Caption = "ind Incid"
            pesquisaReciboGridView.Columns(i).Width = 0
            pesquisaReciboGridView.Columns(i).Visible = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False

            i += 1
            pesquisaReciboGridView.Columns(i).Caption = "ind Incid Descrição"
            pesquisaReciboGridView.Columns(i).Width = 65
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False

            i = i + 1
            pesquisaReciboGridView.Columns(i).Caption = "rem FGTS"
            pesquisaReciboGridView.Columns(i).Width = 65
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False

            i = i + 1
            pesquisaReciboGridView.Columns(i).Caption = "dps FGTS"
            pesquisaReciboGridView.Columns(i).Width = 65
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False

            i = i + 1
            ' The last four visible columns hold the FGTS and payroll amounts, each with a width
            ' share of 65.
            pesquisaReciboGridView.Columns(i).Caption = "Valor Folha"
            pesquisaReciboGridView.Columns(i).Width = 65
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False

            i = i + 1
            pesquisaReciboGridView.Columns(i).Caption = "dps FGTS Folha"
            pesquisaReciboGridView.Columns(i).Width = 65
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False

            i = i + 1


        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' On load, the rows are fetched for the identifier in idEsocial and handed to AlimentaGrid, so
    ''' the grid is filled only once per form instance.
    ''' </summary>
    Private Sub S5003Form_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load


        Dim business As New S5003Business

        ' Any exception raised by the query reaches this handler, because only AlimentaGrid
        ' catches exceptions, and only its own.
        Dim lista As List(Of S5003MontaGrid) = business.GerarGridDeConsulta(idEsocial)

        AlimentaGrid(lista)


    End Sub
End Class
