' Stand-in for the XmlRender.XmlBrowser control (XmlViewerForm): a read-only text box that shows the XML text,
' indented when it parses. XmlText gives back the text as it was set.
Namespace XmlRender

    Public Class XmlBrowser
        Inherits TextBox

        Public Enum XslTransformType
            Minified
        End Enum

        Private texto As String = ""

        Public Sub New()
            Multiline = True
            [ReadOnly] = True
            WordWrap = False
            ScrollBars = ScrollBars.Both
            Font = New Font(FontFamily.GenericMonospace, 9)
        End Sub

        Public Property XmlDocumentTransformType As XslTransformType

        Public Property XmlText As String
            Get
                Return texto
            End Get
            Set(value As String)
                texto = If(value, "")
                ' Mono's TextBox throws when its text is replaced while it is scrolled down with text selected.
                [Select](0, 0)
                Try
                    Text = System.Xml.Linq.XDocument.Parse(texto).ToString
                Catch ex As System.Xml.XmlException
                    Text = texto
                End Try
            End Set
        End Property

        Public WriteOnly Property XmlDocument As System.Xml.XmlDocument
            Set(value As System.Xml.XmlDocument)
                XmlText = If(value Is Nothing, "", value.OuterXml)
            End Set
        End Property
    End Class

End Namespace
