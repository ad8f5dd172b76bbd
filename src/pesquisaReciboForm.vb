''' <summary>
''' Lets the user pick an eSocial receipt for one event. The caller sets getNomeEvento before
''' showing the form. Load fetches that event's receipts through
''' parametrosBusiness.PesquisaReciboEsocial and binds them to the grid. A double-click copies the
''' focused row's receipt number and IDesocial into the public fields and closes the form. The
''' caller reads numeroRecibo and IDesocial after closing, and both are Nothing if the row could not
''' be read.
''' </summary>
Public Class pesquisaReciboForm
    Public getNomeEvento As String
    Public numeroRecibo As String
    Public IDesocial As String

    Private Sub pesquisaReciboForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim pbus As New parametrosBusiness
        Dim listaRecibo As List(Of PesquisaRecibo)

        Me.Text = Me.Text & " - " & getNomeEvento
        listaRecibo = pbus.PesquisaReciboEsocial(getNomeEvento)

        ' A Nothing result leaves the grid unbound, and no columns are captioned.
        If Not (IsNothing(listaRecibo)) Then AlimentaGrid(listaRecibo)

    End Sub

    ''' <summary>
    ''' Captions, widths and locks are applied by column position, so they depend on the order of
    ''' the columns the grid builds from the list: selection, receipt number, IDEsocial, date/time,
    ''' protocol.
    ''' </summary>
    Public Sub AlimentaGrid(listaProtocolo As List(Of PesquisaRecibo))
        ' Clearing the columns and the data source first makes the grid rebuild its columns from
        ' the new list, rather than keeping columns from an earlier binding.
        Me.pesquisaGridView.Columns.Clear()

        Me.pesquisaGridControl.DataSource = Nothing
        Me.pesquisaGridControl.RefreshDataSource()
        Me.pesquisaGridView.RefreshData()

        pesquisaGridControl.DataSource = listaProtocolo
        pesquisaGridView.OptionsFind.ClearFindOnClose = True
        pesquisaGridView.OptionsView.ColumnAutoWidth = True

        Dim pos As Integer = 0

        pesquisaGridView.Columns(pos).Caption = "Selecione"
        pesquisaGridView.Columns(pos).Width = 30
        pesquisaGridView.Columns(pos).OptionsColumn.AllowEdit = False
        pesquisaGridView.Columns(pos).OptionsColumn.AllowMove = False

        pos += 1
        pesquisaGridView.Columns(pos).Caption = "Numero do Recibo"
        pesquisaGridView.Columns(pos).Width = 70
        pesquisaGridView.Columns(pos).OptionsColumn.AllowEdit = False
        pesquisaGridView.Columns(pos).OptionsColumn.AllowMove = False

        pos += 1
        pesquisaGridView.Columns(pos).Caption = "IDEsocial"
        pesquisaGridView.Columns(pos).Width = 70
        pesquisaGridView.Columns(pos).OptionsColumn.AllowEdit = False
        pesquisaGridView.Columns(pos).OptionsColumn.AllowMove = False

        pos += 1
        pesquisaGridView.Columns(pos).Caption = "Data e Hora"
        pesquisaGridView.Columns(pos).Width = 70
        pesquisaGridView.Columns(pos).OptionsColumn.AllowEdit = False
        pesquisaGridView.Columns(pos).OptionsColumn.AllowMove = False

        pos += 1
        pesquisaGridView.Columns(pos).Caption = "Protocolo"
        pesquisaGridView.Columns(pos).Width = 70
        pesquisaGridView.Columns(pos).OptionsColumn.AllowEdit = False
        pesquisaGridView.Columns(pos).OptionsColumn.AllowMove = False

    End Sub

    Private Sub pesquisaGridView_DoubleClick(sender As Object, e As EventArgs) Handles pesquisaGridView.DoubleClick
        Try

            ' Cells are read by the field names numeroRecibo and IDesocial. If no row is focused
            ' or a value is missing, ToString fails, and the Catch sets both fields to Nothing
            ' before closing.
            Dim nomeRecibo As String = Me.pesquisaGridView.GetFocusedRowCellValue("numeroRecibo").ToString
            Me.numeroRecibo = nomeRecibo

            Dim idEsocial As String = Me.pesquisaGridView.GetFocusedRowCellValue("IDesocial").ToString
            Me.IDesocial = idEsocial
            Me.Close()

        Catch ex As Exception
            Me.numeroRecibo = Nothing
            Me.IDesocial = Nothing
            Me.Close()
        End Try
    End Sub

    Private Sub pesquisaReciboForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

    End Sub
End Class
