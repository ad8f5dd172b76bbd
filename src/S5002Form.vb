''' <summary>
''' Loads two read-only DevExpress grids for one eSocial record: the Load handler passes idEsocial
''' to S5002Business, which returns an eSocial-side list and a payroll-side list, and each list goes
''' to its own grid-filling method. Each method rebinds its grid, lets the grid build columns from
''' the list's item properties, and then sets caption, width, visibility and locking by column
''' position. idEsocial must be set before the form is shown, because Load is the only place it is
''' read.
''' </summary>
Public Class S5002Form
    ''' <summary>
    ''' Set by the caller before Show; it is passed unchanged to both business queries during Load.
    ''' </summary>
    Public idEsocial As String

    ''' <summary>
    ''' One S5002Business instance serves both queries. The eSocial grid is filled before the
    ''' payroll grid is queried, so if the first query throws, the second grid is never loaded.
    ''' </summary>
    Private Sub S5002Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim listaS5002 As New List(Of S5002MontaEsocialGrid)

        Dim business As New S5002Business

        listaS5002 = business.GerarGridDeConsultaEsocial(Me.idEsocial)

        AlimentaGridEsocial(listaS5002)

        Dim listaFolhagrid As New List(Of S5002MontaFolhaGrid)

        ' The same idEsocial key is used again, so both grids describe the same record and can be
        ' compared side by side.
        listaFolhagrid = business.GerarGridDeConsultaFolha(Me.idEsocial)

        AlimentaGridFolha(listaFolhagrid)

    End Sub



    ''' <summary>
    ''' Binds the eSocial list and configures seven positional columns. Indexes 0 and 3 are hidden.
    ''' Index 2 (Categoria), 5 (Descrição) and 6 (Valor) never have Visible set, so they keep the
    ''' visibility the grid gave them when it generated them.
    ''' </summary>
    Private Sub AlimentaGridEsocial(listaProtocolo As List(Of S5002MontaEsocialGrid))

        Try

            ' Clearing the columns before the new DataSource is set makes the grid regenerate them
            ' from the new item type, so the indexes below always refer to freshly built columns.
            Me.pesquisaReciboEsocialGridView.Columns.Clear()
            Me.pesquisaReciboEsocialGridControl.DataSource = Nothing
            Me.pesquisaReciboEsocialGridControl.RefreshDataSource()
            Me.pesquisaReciboEsocialGridView.RefreshData()

            ' Column order follows the property order of S5002MontaEsocialGrid. Reordering those
            ' properties would shift every caption and hidden flag below.
            Me.pesquisaReciboEsocialGridControl.DataSource = listaProtocolo

            Me.pesquisaReciboEsocialGridControl.RefreshDataSource()
            Me.pesquisaReciboEsocialGridView.RefreshData()

            ' With ColumnAutoWidth on, the grid stretches its columns to fill the view, so the
            ' Width values below do not act as fixed pixel sizes.
            Me.pesquisaReciboEsocialGridView.OptionsFind.ClearFindOnClose = True
            Me.pesquisaReciboEsocialGridView.OptionsView.ColumnAutoWidth = True


            ' Each column is reached by a running index. If the list type yields fewer than seven
            ' columns, the first missing index raises an exception, the Catch ends the setup
            ' there, and any later columns keep their generated settings.
            Dim coluna As Integer = 0

            ' The identifier column stays bound but hidden, so it remains in the data without
            ' being shown.
            Me.pesquisaReciboEsocialGridView.Columns(coluna).Caption = "IDEsocial"
            Me.pesquisaReciboEsocialGridView.Columns(coluna).Width = 0
            Me.pesquisaReciboEsocialGridView.Columns(coluna).Visible = False
            Me.pesquisaReciboEsocialGridView.Columns(coluna).OptionsColumn.AllowEdit = False
            Me.pesquisaReciboEsocialGridView.Columns(coluna).OptionsColumn.AllowMove = False

            coluna += 1

            Me.pesquisaReciboEsocialGridView.Columns(coluna).Caption = "CPF"
            Me.pesquisaReciboEsocialGridView.Columns(coluna).Width = 0
            Me.pesquisaReciboEsocialGridView.Columns(coluna).Visible = True
            Me.pesquisaReciboEsocialGridView.Columns(coluna).OptionsColumn.AllowEdit = False
            Me.pesquisaReciboEsocialGridView.Columns(coluna).OptionsColumn.AllowMove = False

            coluna += 1

            Me.pesquisaReciboEsocialGridView.Columns(coluna).Caption = "Categoria"
            Me.pesquisaReciboEsocialGridView.Columns(coluna).Width = 20
            Me.pesquisaReciboEsocialGridView.Columns(coluna).OptionsColumn.AllowEdit = False
            Me.pesquisaReciboEsocialGridView.Columns(coluna).OptionsColumn.AllowMove = False

            coluna += 1

            Me.pesquisaReciboEsocialGridView.Columns(coluna).Caption = "IDTipo"
            Me.pesquisaReciboEsocialGridView.Columns(coluna).Width = 0
            Me.pesquisaReciboEsocialGridView.Columns(coluna).Visible = False
            Me.pesquisaReciboEsocialGridView.Columns(coluna).OptionsColumn.AllowEdit = False
            Me.pesquisaReciboEsocialGridView.Columns(coluna).OptionsColumn.AllowMove = False

            coluna += 1

            Me.pesquisaReciboEsocialGridView.Columns(coluna).Caption = "ideDmDev"
            Me.pesquisaReciboEsocialGridView.Columns(coluna).Width = 0
            Me.pesquisaReciboEsocialGridView.Columns(coluna).Visible = True
            Me.pesquisaReciboEsocialGridView.Columns(coluna).OptionsColumn.AllowEdit = False
            Me.pesquisaReciboEsocialGridView.Columns(coluna).OptionsColumn.AllowMove = False

            coluna += 1

            Me.pesquisaReciboEsocialGridView.Columns(coluna).Caption = "Descrição"
            Me.pesquisaReciboEsocialGridView.Columns(coluna).Width = 300
            Me.pesquisaReciboEsocialGridView.Columns(coluna).OptionsColumn.AllowEdit = False
            Me.pesquisaReciboEsocialGridView.Columns(coluna).OptionsColumn.AllowMove = False


            coluna += 1

            Me.pesquisaReciboEsocialGridView.Columns(coluna).Caption = "Valor"
            Me.pesquisaReciboEsocialGridView.Columns(coluna).Width = 60
            Me.pesquisaReciboEsocialGridView.Columns(coluna).OptionsColumn.AllowEdit = False
            Me.pesquisaReciboEsocialGridView.Columns(coluna).OptionsColumn.AllowMove = False


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Builds the payroll grid with the same rebind-then-configure sequence. It expects six
    ''' positional columns from S5002MontaFolhaGrid. Indexes 0 (IDEsocial) and 4 (Descrição) are
    ''' hidden, and Cpf, IDTipo, ideDmDev and Valor are shown, so four columns remain visible.
    ''' </summary>
    Public Function AlimentaGridFolha(lista As List(Of S5002MontaFolhaGrid))
        Try

            ' Clearing the columns first gives the same regeneration as in the eSocial grid, and
            ' the indexes again depend on the list type's property order.
            Me.valorFolhaGridView.Columns.Clear()
            Me.valorFolhaGridControl.DataSource = Nothing
            Me.valorFolhaGridControl.RefreshDataSource()
            Me.valorFolhaGridView.RefreshData()

            Me.valorFolhaGridControl.DataSource = lista

            Me.valorFolhaGridControl.RefreshDataSource()
            Me.valorFolhaGridView.RefreshData()

            Me.valorFolhaGridView.OptionsFind.ClearFindOnClose = True
            Me.valorFolhaGridView.OptionsView.ColumnAutoWidth = True

            Dim coluna As Integer = 0


            Me.valorFolhaGridView.Columns(coluna).Caption = "IDEsocial"
            Me.valorFolhaGridView.Columns(coluna).Width = 0
            Me.valorFolhaGridView.Columns(coluna).Visible = False
            Me.valorFolhaGridView.Columns(coluna).OptionsColumn.AllowEdit = False
            Me.valorFolhaGridView.Columns(coluna).OptionsColumn.AllowMove = False
            coluna += 1

            ' Unlike the eSocial grid, this grid shows IDTipo, and it places Cpf at index 3
            ' instead of index 1.
            Me.valorFolhaGridView.Columns(coluna).Caption = "IDTipo"
            Me.valorFolhaGridView.Columns(coluna).Width = 0
            Me.valorFolhaGridView.Columns(coluna).Visible = True
            Me.valorFolhaGridView.Columns(coluna).OptionsColumn.AllowEdit = False
            Me.valorFolhaGridView.Columns(coluna).OptionsColumn.AllowMove = False
            coluna += 1

            Me.valorFolhaGridView.Columns(coluna).Caption = "ideDmDev"
            Me.valorFolhaGridView.Columns(coluna).Width = 0
            Me.valorFolhaGridView.Columns(coluna).Visible = True
            Me.valorFolhaGridView.Columns(coluna).OptionsColumn.AllowEdit = False
            Me.valorFolhaGridView.Columns(coluna).OptionsColumn.AllowMove = False
            coluna += 1

            Me.valorFolhaGridView.Columns(coluna).Caption = "Cpf"
            Me.valorFolhaGridView.Columns(coluna).Width = 200
            Me.valorFolhaGridView.Columns(coluna).Visible = True
            Me.valorFolhaGridView.Columns(coluna).OptionsColumn.AllowEdit = False
            Me.valorFolhaGridView.Columns(coluna).OptionsColumn.AllowMove = False
            coluna += 1

            ' The description is hidden here but shown in the eSocial grid, so this grid shows
            ' only identifiers and the value.
            Me.valorFolhaGridView.Columns(coluna).Caption = "Descrição"
            Me.valorFolhaGridView.Columns(coluna).Width = 0
            Me.valorFolhaGridView.Columns(coluna).Visible = False
            Me.valorFolhaGridView.Columns(coluna).OptionsColumn.AllowEdit = False
            Me.valorFolhaGridView.Columns(coluna).OptionsColumn.AllowMove = False
            coluna += 1

            Me.valorFolhaGridView.Columns(coluna).Caption = "Valor"
            Me.valorFolhaGridView.Columns(coluna).Width = 50
            Me.valorFolhaGridView.Columns(coluna).Visible = True
            Me.valorFolhaGridView.Columns(coluna).OptionsColumn.AllowEdit = False
            Me.valorFolhaGridView.Columns(coluna).OptionsColumn.AllowMove = False

        Catch ex As Exception

        End Try
    End Function


End Class
