' Stand-in for the Stimulsoft report renderer (Stimulsoft.Report.StiReport): only the members the program uses
' (PrincipalForm.ValidacaoEEnvioEmLotes.vb). Load reads the layout file; Show opens a plain window with the layout's title, the
' variables and one grid per registered data source (an object or a list of objects).
Namespace Stimulsoft.Report

    Public Class StiReport
        Public ReadOnly Property Dictionary As New StiDictionary
        Private ReadOnly dados As New Dictionary(Of String, Object)
        Private titulo As String

        Public Sub Load(path As String)
            Dim layout = System.Xml.Linq.XDocument.Load(path)
            titulo = If(CStr(layout.Root.Attribute("Title")), IO.Path.GetFileNameWithoutExtension(path))
            For Each v In layout.Root.Elements("Variable")
                ' Each variable from the layout starts here with no value, whatever the layout
                ' holds, whereas Stimulsoft keeps the value the template gives it. Show then
                ' prints an empty value for every variable the program does not set.
                Dictionary.Variables(CStr(v.Attribute("Name"))) = New StiVariable
            Next
        End Sub

        Public Sub RegData(name As String, data As Object)
            dados(name) = data
        End Sub

        Public Sub Show()
            Dim painel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .FlowDirection = FlowDirection.TopDown, .WrapContents = False}
            For Each v In Dictionary.Variables
                painel.Controls.Add(New Label With {.AutoSize = True, .Text = v.Key & ": " & CStr(v.Value.Value)})
            Next
            For Each d In dados
                Dim itens = If(TypeOf d.Value Is IEnumerable AndAlso Not TypeOf d.Value Is String, CType(d.Value, IEnumerable).Cast(Of Object), {d.Value}).Where(Function(x) x IsNot Nothing).ToList
                Dim props = If(itens.Count > 0, itens(0).GetType().GetProperties(), {})
                Dim grade As New DataGridView With {.Width = 860, .Height = 200, .ReadOnly = True, .AllowUserToAddRows = False}
                grade.DefaultCellStyle.WrapMode = DataGridViewTriState.True
                For Each p In props
                    grade.Columns.Add(p.Name, p.Name)
                Next
                For Each item In itens
                    Dim valores = props.Select(Function(p) p.GetValue(item, Nothing)).ToArray
                    ' One line per line of text (Mono's row auto-size measures multi-line cells short).
                    grade.Rows(grade.Rows.Add(valores)).Height = grade.Font.Height * (1 + valores.Select(Function(v) CStr(v & "").Count(Function(c) c = vbLf)).DefaultIfEmpty.Max) + 8
                Next
                grade.AutoResizeColumns()
                painel.Controls.Add(New Label With {.AutoSize = True, .Text = d.Key, .Font = New Font(Control.DefaultFont, FontStyle.Bold)})
                painel.Controls.Add(grade)
            Next
            Dim janela As New Form With {.Text = titulo, .Width = 900, .Height = 600}
            janela.Controls.Add(painel)
            janela.Show()
        End Sub
    End Class

    Public Class StiDictionary
        Public ReadOnly Property Databases As New List(Of Object)
        Public ReadOnly Property Variables As New Dictionary(Of String, StiVariable)
    End Class

    Public Class StiVariable
        Public Property Value As Object
    End Class

End Namespace
