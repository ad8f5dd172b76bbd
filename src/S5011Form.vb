' Shows the values returned by S5011Business.ValoresEsocial for one idEsocial in a read-only
' DevExpress grid when the form loads. The caller must set idEsocial before the form is shown.
' AlimentaGrid clears the old columns and rebinds the list so the grid builds its columns from the
' list item type. It then sets captions by position, so the bound type must yield at least ten
' columns in the order the captions expect.
Imports DevExpress.Utils
Public Class S5011Form
    ''' <summary>
    ''' Set by the caller before Load runs, and passed unchanged to ValoresEsocial.
    ''' </summary>
    Public idEsocial As String
    Private Sub S5011Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim business As New S5011Business
        Dim lista = business.ValoresEsocial(idEsocial)
        AlimentaGrid(lista)
    End Sub

    Private Sub AlimentaGrid(ByVal lista As List(Of S5011MontaGrid))

        ' With no columns defined, binding a new source lets the grid create them again from the
        ' list's properties.
        pesquisaReciboGridView.Columns.Clear()

        ' Binding Nothing and refreshing first drops any earlier source before the new list is
        ' bound.
        pesquisaReciboGridControl.DataSource = Nothing
        pesquisaReciboGridControl.RefreshDataSource()
        pesquisaReciboGridView.RefreshData()

        pesquisaReciboGridControl.DataSource = lista
        pesquisaReciboGridControl.RefreshDataSource()
        pesquisaReciboGridView.RefreshData()


        ' With ColumnAutoWidth on, the widths below are scaled to fill the view, so they act as
        ' relative proportions rather than exact pixels.
        pesquisaReciboGridView.OptionsFind.ClearFindOnClose = True
        pesquisaReciboGridView.OptionsView.ColumnAutoWidth = True

        ' i walks the generated columns in order, and each block below moves it on by one.
        Dim i As Integer = 0

        pesquisaReciboGridView.Columns(i).Caption = "IDEsocial"
        pesquisaReciboGridView.Columns(i).Width = 50
        ' The first column is kept in the data but hidden from the user.
        pesquisaReciboGridView.Columns(i).Visible = False
        pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
        pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False
        i = i + 1

        pesquisaReciboGridView.Columns(i).Caption = "indApuracao"
        pesquisaReciboGridView.Columns(i).Width = 50
        pesquisaReciboGridView.Columns(i).Visible = True
        pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
        pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False
        i = i + 1

        pesquisaReciboGridView.Columns(i).Caption = "perApur"
        pesquisaReciboGridView.Columns(i).Width = 50
        pesquisaReciboGridView.Columns(i).Visible = True
        pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
        pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False
        i = i + 1

        ' From here on Visible is not set, so these columns keep their default visibility.
        pesquisaReciboGridView.Columns(i).Caption = "CNPJ"
        pesquisaReciboGridView.Columns(i).Width = 50
        pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
        pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False
        i = i + 1

        pesquisaReciboGridView.Columns(i).Caption = "indIncid"
        pesquisaReciboGridView.Columns(i).Width = 40
        pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
        pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False
        i = i + 1

        pesquisaReciboGridView.Columns(i).Caption = "CodCateg"
        pesquisaReciboGridView.Columns(i).Width = 50
        pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
        pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False
        i = i + 1

        pesquisaReciboGridView.Columns(i).Caption = "valor Esocial Base de calculo + Sal Mat"
        pesquisaReciboGridView.Columns(i).Width = 50
        pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
        pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False
        i = i + 1

        ' Each Esocial caption is followed by its Folha counterpart, given width 65 instead of 50.
        pesquisaReciboGridView.Columns(i).Caption = "valor Folha Base de calculo + Sal Mat"
        pesquisaReciboGridView.Columns(i).Width = 65
        pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
        pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False
        i = i + 1


        pesquisaReciboGridView.Columns(i).Caption = "valor Esocial Salario Familia"
        pesquisaReciboGridView.Columns(i).Width = 50
        pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
        pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False
        i = i + 1

        pesquisaReciboGridView.Columns(i).Caption = "valor Folha Salario Familia"
        pesquisaReciboGridView.Columns(i).Width = 65
        pesquisaReciboGridView.Columns(i).OptionsColumn.AllowEdit = False
        pesquisaReciboGridView.Columns(i).OptionsColumn.AllowMove = False
        ' i ends at 10 and is not used again, so any columns past the tenth keep their generated
        ' captions.
        i = i + 1

    End Sub


End Class
