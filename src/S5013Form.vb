' On load, this form fetches grid rows for the value in idEsocial from S5013Business and binds
' them to a DevExpress grid. AlimentaGrid then sets up the columns by position: it hides the code
' columns and shows their description columns. idEsocial must be assigned before the form loads,
' because Load is the only caller of the query.
Imports DevExpress.XtraGrid.Views
Imports DevExpress.Data.Filtering
Imports DevExpress.Utils

Public Class S5013Form

    ''' <summary>
    ''' Load passes this value to GerarGridDeConsulta unchanged, so the caller sets it between
    ''' creating the form and showing it.
    ''' </summary>
    Public idEsocial As String

    Private Sub S5013Form_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim business As New S5013Business()
        Dim listaProtocolos As List(Of S5013MontaGrid) = business.GerarGridDeConsulta(idEsocial)
        AlimentaGrid(listaProtocolos)
    End Sub

    ''' <summary>
    ''' The method clears and rebinds, so calling it again with a new list replaces both the rows
    ''' and the column setup.
    ''' </summary>
    Private Sub AlimentaGrid(listaProtocolo As List(Of S5013MontaGrid))
        Try
            ' Removing the columns and clearing DataSource first lets the view build its columns
            ' again from the new list, so no columns are left over from an earlier binding.
            Me.pesquisaReciboGridView.Columns.Clear()
            pesquisaReciboGridControl.DataSource = Nothing
            Me.pesquisaReciboGridControl.RefreshDataSource()
            Me.pesquisaReciboGridView.RefreshData()

            ' The view creates one column per public property of S5013MontaGrid, in declaration
            ' order. Every index used below relies on that order.
            pesquisaReciboGridControl.DataSource = listaProtocolo
            Me.pesquisaReciboGridControl.RefreshDataSource()
            Me.pesquisaReciboGridView.RefreshData()

            pesquisaReciboGridView.OptionsFind.ClearFindOnClose = True
            ' With auto width on, the Width values below act as relative shares of the view's
            ' width, 50 against 40, not as fixed pixel sizes.
            pesquisaReciboGridView.OptionsView.ColumnAutoWidth = True
            ' i moves through the columns 0 to 12, one block per column, and ends at 13. If the
            ' list is Nothing, no columns exist, so Columns(0) throws and the Catch leaves the
            ' grid empty.
            Dim i As Integer = 0
            pesquisaReciboGridView.Columns(i).Caption = "IDEsocial"
            pesquisaReciboGridView.Columns(i).Width = 50
            ' Column 0 is hidden, so its AllowEdit setting has no visible effect.
            pesquisaReciboGridView.Columns(i).Visible = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = True
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False
            i = i + 1

            pesquisaReciboGridView.Columns(i).Caption = "CNPJ"
            pesquisaReciboGridView.Columns(i).Width = 50
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False
            i = i + 1

            pesquisaReciboGridView.Columns(i).Caption = "Cod Lotação"
            pesquisaReciboGridView.Columns(i).Width = 40
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False
            i = i + 1

            pesquisaReciboGridView.Columns(i).Caption = "tpLotacao"
            pesquisaReciboGridView.Columns(i).Width = 40
            ' Codes at indexes 3, 5 and 7 are hidden. Each is followed by a visible description
            ' column, so users read text rather than raw codes.
            pesquisaReciboGridView.Columns(i).Visible = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False
            i = i + 1

            pesquisaReciboGridView.Columns(i).Caption = "tpLotacao Descrição"
            pesquisaReciboGridView.Columns(i).Width = 40
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False
            i = i + 1

            pesquisaReciboGridView.Columns(i).Caption = "tpValor"
            pesquisaReciboGridView.Columns(i).Width = 40
            pesquisaReciboGridView.Columns(i).Visible = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False
            i = i + 1

            pesquisaReciboGridView.Columns(i).Caption = "tpValor Descrição"
            pesquisaReciboGridView.Columns(i).Width = 40
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False
            i = i + 1

            pesquisaReciboGridView.Columns(i).Caption = "indIncid"
            pesquisaReciboGridView.Columns(i).Width = 40
            pesquisaReciboGridView.Columns(i).Visible = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False
            i = i + 1

            pesquisaReciboGridView.Columns(i).Caption = "indIncid Descricão"
            pesquisaReciboGridView.Columns(i).Width = 40
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False
            i = i + 1

            ' The captions pair the FGTS base and value from eSocial with the payroll figures, so
            ' the two sources appear side by side in the last four columns.
            pesquisaReciboGridView.Columns(i).Caption = "baseFGTS Esocial"
            pesquisaReciboGridView.Columns(i).Width = 40
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False
            i = i + 1

            pesquisaReciboGridView.Columns(i).Caption = "vrFGTS Esocial"
            pesquisaReciboGridView.Columns(i).Width = 40
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False
            i = i + 1

            pesquisaReciboGridView.Columns(i).Caption = "baseFgts Folha"
            pesquisaReciboGridView.Columns(i).Width = 40
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False
            i = i + 1

            pesquisaReciboGridView.Columns(i).Caption = "vrFGTS Folha"
            pesquisaReciboGridView.Columns(i).Width = 40
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
            pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False
            i = i + 1

        Catch
        End Try
    End Sub
End Class
