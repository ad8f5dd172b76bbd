' Builds a RelacaoErro summary for one eSocial event that failed XSD validation. ListaErros picks
' a builder by event name (S2200, S2400, S2410 or S1210). Each builder parses the event XML and
' copies a few identifying fields into descricao. It then walks validacaoXsd.tagErros, appending
' each error to tagErros and the matching descriptions from listaRelatorioErroDescricao to
' descricaoTagErro. Failures are shown in a message box instead of being thrown.
Imports System.Data.SqlClient
Imports Dapper
Imports System.Xml
Imports System.Environment

Public Class RelacaoErroBusiness

    ''' <summary>
    ''' Returns Nothing for any event name not listed below; since each builder catches its own
    ''' errors, the outer Catch only sees failures before a builder runs, such as a Nothing evento.
    ''' </summary>
    Public Function ListaErros(ByVal evento As Evento, ByVal validacaoXsd As ValidacaoXsd, ByVal listaRelatorioErroDescricao As List(Of RelatorioErroDescricao)) As RelacaoErro
        Try
            Select Case evento.Nome
                Case "S2200"
                    Dim listaCapa = ListErroS2200(evento, validacaoXsd, listaRelatorioErroDescricao)
                    Return listaCapa
                Case "S2400"
                    Dim listaCapa = ListErroS2400(evento, validacaoXsd, listaRelatorioErroDescricao)
                    Return listaCapa
                Case "S2410"
                    Dim listaCapa = ListErroS2410(evento, validacaoXsd, listaRelatorioErroDescricao)
                    Return listaCapa
                Case "S1210"
                    Dim listaCapa = ListErroS1210(evento, validacaoXsd, listaRelatorioErroDescricao)
                    Return listaCapa
                Case Else
                    Return Nothing
            End Select

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    Public Function ListErroS2200(ByVal evento As Evento, ByVal validacaoXsd As ValidacaoXsd, ByVal listaRelatorioErroDescricao As List(Of RelatorioErroDescricao)) As RelacaoErro
        Try
            ' nomeEvento is set up front because it is later the key for filtering descriptions.
            Dim relacaoErro = New RelacaoErro With {
                .IDEsocial = evento.Id,
                .nomeEvento = evento.Nome
            }

            Dim xml = New XmlDocument()
            xml.LoadXml(evento.Xml)

            ' Each lookup takes the first element with that tag; if the tag is absent, indexing
            ' yields Nothing and .InnerText throws, so the Catch below returns an empty
            ' RelacaoErro.
            Dim matricula = xml.GetElementsByTagName("matricula")(0).InnerText.ToString()
            Dim nomeFuncionario = xml.GetElementsByTagName("nmTrab")(0).InnerText.ToString
            Dim cpfFuncionario = xml.GetElementsByTagName("cpfTrab")(0).InnerText.ToString
            ' Example: matricula 123, nmTrab N and cpfTrab 111 give "Matricula: 123 || Nome: N ||
            ' CPF: 111".
            Dim dados = "Matricula: " & matricula & " || Nome: " & nomeFuncionario & " || CPF: " & cpfFuncionario

            relacaoErro.descricao = dados

            ' Each error is appended with a trailing line break, so errors A and B leave tagErros
            ' as A, NewLine, B, NewLine; duplicates are kept and looked up again.
            For Each erro In validacaoXsd.tagErros
                Dim padrao = erro.ToString() & NewLine
                relacaoErro.tagErros = relacaoErro.tagErros + padrao

                ' The test looks at the accumulated tagErros, not the current error, so once one
                ' non-blank error has been added, every later error is looked up even if it is
                ' blank.
                If Not String.IsNullOrEmpty(relacaoErro.tagErros.Trim) Then
                    ' A description applies when its evento equals this event's name and its
                    ' tagErro equals the current error with surrounding whitespace removed; every
                    ' matching row is appended in list order, each followed by a line break.
                    Dim relatorioErroDescricao = listaRelatorioErroDescricao.Where(Function(x) x.evento = relacaoErro.nomeEvento And x.tagErro = padrao.Trim).ToList

                    If Not IsNothing(relatorioErroDescricao) Then
                        For Each itemDescricaoAux In relatorioErroDescricao
                            Dim padraoDescricao = itemDescricaoAux.descricaoTagErro & NewLine
                            relacaoErro.descricaoTagErro = relacaoErro.descricaoTagErro + padraoDescricao
                        Next
                    End If

                End If
            Next

            ' The timestamp is set only on success; the Catch path returns a RelacaoErro with none
            ' of these fields assigned.
            relacaoErro.dataHora = Now()

            Return relacaoErro
        Catch ex As Exception
            ' Any failure, including a missing tag or malformed XML, shows the exception text and
            ' returns a fresh empty RelacaoErro rather than Nothing, unlike ListaErros.
            MsgBox(ex.ToString)
            Dim relacaoErro = New RelacaoErro
            Return relacaoErro
        End Try
    End Function

    ''' <summary>
    ''' Same flow as ListErroS2200, identifying the beneficiary by nmBenefic and cpfBenef instead of
    ''' registration number, worker name and worker CPF.
    ''' </summary>
    Public Function ListErroS2400(ByVal evento As Evento, ByVal validacaoXsd As ValidacaoXsd, ByVal listaRelatorioErroDescricao As List(Of RelatorioErroDescricao)) As RelacaoErro
        Try
            Dim relacaoErro = New RelacaoErro With {
                .IDEsocial = evento.Id,
                .nomeEvento = evento.Nome
            }

            Dim xml = New XmlDocument()
            xml.LoadXml(evento.Xml)

            ' A missing nmBenefic or cpfBenef tag throws here and ends in the Catch below.
            Dim nomeBeneficiario = xml.GetElementsByTagName("nmBenefic")(0).InnerText.ToString()
            Dim cpfBeneficiario = xml.GetElementsByTagName("cpfBenef")(0).InnerText.ToString
            Dim dados = "Nome: " & nomeBeneficiario & " || CPF: " & cpfBeneficiario

            relacaoErro.descricao = dados

            For Each erro In validacaoXsd.tagErros
                Dim padrao = erro.ToString() & NewLine
                relacaoErro.tagErros = relacaoErro.tagErros + padrao

                If Not String.IsNullOrEmpty(relacaoErro.tagErros.Trim) Then
                    Dim relatorioErroDescricao = listaRelatorioErroDescricao.Where(Function(x) x.evento = relacaoErro.nomeEvento And x.tagErro = padrao.Trim).ToList

                    If Not IsNothing(relatorioErroDescricao) Then
                        For Each itemDescricaoAux In relatorioErroDescricao
                            Dim padraoDescricao = itemDescricaoAux.descricaoTagErro & NewLine
                            relacaoErro.descricaoTagErro = relacaoErro.descricaoTagErro + padraoDescricao
                        Next
                    End If

                End If
            Next

            relacaoErro.dataHora = Now()
            Return relacaoErro
        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim relacaoErro = New RelacaoErro
            Return relacaoErro
        End Try
    End Function

    ''' <summary>
    ''' Same flow as ListErroS2200, identifying the event by nrBeneficio and cpfBenef.
    ''' </summary>
    Public Function ListErroS2410(ByVal evento As Evento, ByVal validacaoXsd As ValidacaoXsd, ByVal listaRelatorioErroDescricao As List(Of RelatorioErroDescricao)) As RelacaoErro
        Try
            Dim relacaoErro = New RelacaoErro With {
                .IDEsocial = evento.Id,
                .nomeEvento = evento.Nome
            }

            Dim xml = New XmlDocument()
            xml.LoadXml(evento.Xml)

            Dim numeroBeneficio = xml.GetElementsByTagName("nrBeneficio")(0).InnerText.ToString()
            Dim cpfBeneficiario = xml.GetElementsByTagName("cpfBenef")(0).InnerText.ToString
            ' Example: nrBeneficio 42 and cpfBenef 111 give "Número do benefício: 42 || CPF: 111".
            Dim dados = "Número do benefício: " & numeroBeneficio & " || CPF: " & cpfBeneficiario

            relacaoErro.descricao = dados

            For Each erro In validacaoXsd.tagErros
                Dim padrao = erro.ToString() & NewLine
                relacaoErro.tagErros = relacaoErro.tagErros + padrao

                If Not String.IsNullOrEmpty(relacaoErro.tagErros.Trim) Then
                    Dim relatorioErroDescricao = listaRelatorioErroDescricao.Where(Function(x) x.evento = relacaoErro.nomeEvento And x.tagErro = padrao.Trim).ToList

                    If Not IsNothing(relatorioErroDescricao) Then
                        For Each itemDescricaoAux In relatorioErroDescricao
                            Dim padraoDescricao = itemDescricaoAux.descricaoTagErro & NewLine
                            relacaoErro.descricaoTagErro = relacaoErro.descricaoTagErro + padraoDescricao
                        Next
                    End If

                End If
            Next

            relacaoErro.dataHora = Now()
            Return relacaoErro
        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim relacaoErro = New RelacaoErro
            Return relacaoErro
        End Try
    End Function

    ''' <summary>
    ''' Same flow as ListErroS2200 with cpfBenef as the only identifying field, so descricao is
    ''' "CPF: " plus its text.
    ''' </summary>
    Public Function ListErroS1210(ByVal evento As Evento, ByVal validacaoXsd As ValidacaoXsd, ByVal listaRelatorioErroDescricao As List(Of RelatorioErroDescricao)) As RelacaoErro
        Try
            Dim relacaoErro = New RelacaoErro With {
                .IDEsocial = evento.Id,
                .nomeEvento = evento.Nome
            }

            Dim xml = New XmlDocument()
            xml.LoadXml(evento.Xml)

            Dim cpfBeneficiario = xml.GetElementsByTagName("cpfBenef")(0).InnerText.ToString
            Dim dados = "CPF: " & cpfBeneficiario

            relacaoErro.descricao = dados

            ' An empty tagErros collection skips the loop, leaving tagErros and descricaoTagErro
            ' untouched while descricao and dataHora are still set.
            For Each erro In validacaoXsd.tagErros
                Dim padrao = erro.ToString() & NewLine
                relacaoErro.tagErros = relacaoErro.tagErros + padrao

                If Not String.IsNullOrEmpty(relacaoErro.tagErros.Trim) Then
                    Dim relatorioErroDescricao = listaRelatorioErroDescricao.Where(Function(x) x.evento = relacaoErro.nomeEvento And x.tagErro = padrao.Trim).ToList

                    If Not IsNothing(relatorioErroDescricao) Then
                        For Each itemDescricaoAux In relatorioErroDescricao
                            Dim padraoDescricao = itemDescricaoAux.descricaoTagErro & NewLine
                            relacaoErro.descricaoTagErro = relacaoErro.descricaoTagErro + padraoDescricao
                        Next
                    End If

                End If
            Next

            relacaoErro.dataHora = Now()
            Return relacaoErro
        Catch ex As Exception
            ' As in the other builders, an error returns an empty RelacaoErro, so IDEsocial and
            ' nomeEvento are not carried over.
            MsgBox(ex.ToString)
            Dim relacaoErro = New RelacaoErro
            Return relacaoErro
        End Try
    End Function

End Class
