' Loads the event list into the combo box when the form opens, and on search sends the selected
' event's value and the trimmed protocol number to the business layer's protocol query.
Imports DevExpress.XtraBars
Public Class ConsultaProtocoloForm

    Private Sub pesquisaBarButtonItem_ItemClick(sender As Object, e As ItemClickEventArgs) Handles pesquisaBarButtonItem.ItemClick
        ' Text made only of spaces passes this check and reaches the query as an empty string
        ' after trimming.
        If String.IsNullOrEmpty(numeroProtocoloTextBox.Text) Then
            MessageBox.Show("O numero do Protocolo é Obrigatorio")
        Else
            Dim consultaProtocoloBusiness As New ConsultaProtocoloBusiness()
            consultaProtocoloBusiness.ConsutaProtocolo((eventoComboBox.SelectedValue.ToString), (numeroProtocoloTextBox.Text.Trim))
        End If

    End Sub

    Private Sub ConsultaProtocoloForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim consultaProtocoloBusiness As New ConsultaProtocoloBusiness()
        Dim listaEvento As List(Of ConsultaProtocoloComboBox)
        listaEvento = consultaProtocoloBusiness.ListarEventos()
        eventoComboBox.DataSource = listaEvento
        ' The search handler reads SelectedValue, which is each item's "evento" property.
        eventoComboBox.ValueMember = "evento"
        eventoComboBox.DisplayMember = "nome"
    End Sub

    Private Sub BarButtonItem1_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonItem1.ItemClick

    End Sub
End Class
