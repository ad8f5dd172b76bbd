Imports BraleLio.BLL
Imports BraleLio.MODELS
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports BraleLio.ClassesBasicas

Partial Public Class PrincipalForm
    Inherits Form

#Region "Methods"
    ''' <summary>
    ''' Builds one display row per record of a single eSocial event type that the business layer
    ''' reports as accepted. With no records it returns an empty list. It returns Nothing in two
    ''' cases: when the code matches none of the branches below, because the function then reaches
    ''' its end without a Return, and when any step throws. Callers must check for Nothing before
    ''' iterating.
    ''' </summary>
    Public Function ALIMENTA_SUCESSO(Evento As String) As List(Of Evento)
        ' An exception from loading or mapping ends the whole call, and any rows already built are
        ' discarded, so the caller never receives a partial list.
        Try
            ' Every branch follows the same template. The code written in Nome must be the same
            ' code this comparison tests, because Grupo, Schema and XSD are all derived from Nome.
            If Evento = "S1000" Then
                ' The accepted S1000 records are read once, before any row is built, through a new
                ' S1000Business used only for this call. Every branch below has this shape: one
                ' ListESocialSucesso call on that event's Business class, then a loop that maps
                ' each record to an Evento, then a Return. If the list itself came back as
                ' Nothing, the For Each would throw and the Catch would end the call with Nothing.
                Dim listEsocialSucessos As List(Of S1000Mapping) = New S1000Business().ListESocialSucesso

                ' Rows are added in the order ListESocialSucesso returns them. Nothing here sorts
                ' or removes duplicates, so a record returned twice is shown twice.
                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                ' An empty list skips the loop, so the branch returns an empty list rather than
                ' Nothing. A caller can therefore tell "no accepted records of this event" apart
                ' from an error or a code no branch handles.
                For Each sucessoItem In listEsocialSucessos
                    ' Each record gets its own Evento, so rows share no state. Xml and FimValid
                    ' are assigned nowhere in this function, so every row built here keeps them at
                    ' their defaults.
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S1000"
                    eventoRetorno.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                    ' IniValid is copied only in the table branches and, from perApur, in the
                    ' periodic branches. S2190 to S2206, S2230 to S2420 and S3000 never assign it,
                    ' so those rows keep Evento's default value. S2210, S2220 and S2240 set it to
                    ' an empty string instead.
                    eventoRetorno.IniValid = sucessoItem.IniValid
                    ' Grupo, Schema and XSD all read eventoRetorno.Nome, so Nome must be assigned
                    ' before them; moving these lines above it would look up an unset name.
                    ' GetGrupo is an instance method, so a new Utils is created for every record.
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    ' The namespace is the fixed event path plus the version that RetornaVersaoXSD
                    ' picks for this event's XSD under the configured VersaoEsocial. A returned
                    ' version v gives ".../evtInfoEmpregador/v".
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    ' XSD uses the same eventoXml lookup that produced the version above, so the
                    ' namespace and the schema name always refer to the same event.
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    ' Protocolo and NumeroRecibo are copied as stored, and nothing checks that
                    ' they are filled. A record saved without them still becomes a row, with those
                    ' properties unset.
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    ' The processing message stored with the accepted record is exposed as
                    ' XmlRetorno.
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    ' IDOperacao is copied rather than fixed, so an accepted row keeps whatever
                    ' operation its record holds, from 1 for inclusão to 4 for exclusão in the
                    ' Operacao numbering.
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    ' Every row gets this status because only accepted records are listed.
                    ' idTipoRetorno is fixed at 1 in every branch except S1299, which copies it
                    ' from the record.
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' For S1000 the observation repeats the description text, since no per-record
                    ' field is shown.
                    eventoRetorno.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                    ' Member names differ only in case between branches (idESocial and IdESocial,
                    ' Cpf and cpf). Visual Basic ignores case, so each spelling binds to the
                    ' member of that mapping type.
                    eventoRetorno.Id = sucessoItem.idESocial

                    ' A row joins the list only after all its fields are set, so a record that
                    ' throws partway through is never added; the Catch then discards the whole
                    ' list anyway.
                    listaRetorno.Add(eventoRetorno)
                Next
                ' Returning here leaves the function at once, so none of the later ElseIf tests
                ' run for an S1000 call.
                Return listaRetorno

            ElseIf Evento = "S1005" Then
                ' S1005 repeats the S1000 template; only the mapping type, description, schema
                ' path segment and observation differ. From each S1005Mapping it reads IniValid,
                ' Protocolo, mensagemProcessamento, IDOperacao, numeroRecibo, CNPJ, nomeFirma and
                ' IdESocial, so any change to the query behind ListESocialSucesso must keep those
                ' members.
                Dim listEsocialSucessos As List(Of S1005Mapping) = New S1005Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S1005"
                    eventoRetorno.Descricao = "Tabela de Estabelecimetos, Obras ou Unidades de Orgãos Públicos"
                    eventoRetorno.IniValid = sucessoItem.IniValid
                    ' Grupo is declared as Integer on Evento, so the text made by CStr is
                    ' converted back to a number when assigned. A GetGrupo result that does not
                    ' read as a number would throw here, and the whole call would end in the Catch
                    ' with Nothing.
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    ' The path segment evtTabEstab is typed by hand and is not derived from Nome.
                    ' A branch copied for a new event must change both its Nome literal and this
                    ' segment, or the namespace would name one event while the XSD names another.
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtTabEstab/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' A record with CNPJ c and nomeFirma n gives "c - n".
                    eventoRetorno.Observacao = sucessoItem.CNPJ + " - " + sucessoItem.nomeFirma
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S1010" Then
                ' S1010 reads IniValid, Protocolo, mensagemProcessamento, IDOperacao,
                ' numeroRecibo, CodRubr, dscRubr and IdESocial from each S1010Mapping. Only
                ' CodRubr and dscRubr are specific to this event.
                Dim listEsocialSucessos As List(Of S1010Mapping) = New S1010Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S1010"
                    eventoRetorno.Descricao = "Tabela de Rubricas"
                    eventoRetorno.IniValid = sucessoItem.IniValid
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    ' No argument of this expression depends on the record, so within one call the
                    ' namespace differs between rows only if VersaoEsocial changes meanwhile. With
                    ' version v returned, the result is ".../evtTabRubrica/v".
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtTabRubrica/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' Shows the rubric code and its description, for example "c - d".
                    eventoRetorno.Observacao = sucessoItem.CodRubr + " - " + sucessoItem.dscRubr
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S1020" Then
                ' S1020 reads the common fields (IniValid, Protocolo, mensagemProcessamento,
                ' IDOperacao, numeroRecibo, IdESocial) and nothing else. Like S1000, it takes no
                ' identifying field from the record for its observation.
                Dim listEsocialSucessos As List(Of S1020Mapping) = New S1020Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S1020"
                    eventoRetorno.Descricao = "Tabela de Lotações Tributárias"
                    eventoRetorno.IniValid = sucessoItem.IniValid
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    ' evtTabLotacao is the namespace segment of this event. As in every branch, it
                    ' is joined to the version text with +, so the segment must keep its closing
                    ' slash.
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtTabLotacao/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' S1020 shows a fixed text, so rows of this event can only be told apart by
                    ' protocol, receipt or Id.
                    eventoRetorno.Observacao = "Tabela de Lotações Tributárias"
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S1070" Then
                ' Besides the common fields, S1070 reads TpProc and NrProc. TpProc goes through
                ' CStr before joining, while NrProc is joined as it is.
                Dim listEsocialSucessos As List(Of S1070Mapping) = New S1070Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S1070"
                    eventoRetorno.Descricao = "Tabela de Processos Administrativos / Judiciais"
                    eventoRetorno.IniValid = sucessoItem.IniValid
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    ' With version v the namespace becomes ".../evtTabProcesso/v", which is the
                    ' last table-event segment in this chain.
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtTabProcesso/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' CStr makes TpProc a String, so + joins it to the rest as text rather than
                    ' being taken as numeric addition.
                    eventoRetorno.Observacao = CStr(sucessoItem.TpProc) + " - " + sucessoItem.NrProc
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno
            ElseIf Evento = "S2190" Then
                ' S2190 is the first worker branch. It reads IDTrabalhador, Cpf, Matricula and
                ' nmTrab besides Protocolo, mensagemProcessamento, IDOperacao, numeroRecibo and
                ' IdESocial, and no date for IniValid.
                Dim listEsocialSucessos As List(Of S2190Mapping) = New S2190Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S2190"
                    ' S2190 keeps a fixed description like the table events, while S2200 and every
                    ' branch after it leave Descricao empty.
                    eventoRetorno.Descricao = "Registro Preliminar de Trabalhador"
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtAdmPrelim/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' & follows IDTrabalhador because & turns any operand into text, while + only
                    ' joins when both sides are strings. + binds tighter than &, so " - " + Cpf +
                    ' ... is joined first. With text fields the result is the same: 15, c, m, n
                    ' give "15 - c - m - n".
                    eventoRetorno.Observacao = sucessoItem.IDTrabalhador & " - " + sucessoItem.Cpf + " - " + sucessoItem.Matricula + " - " + sucessoItem.nmTrab
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S2200" Then
                ' S2200 reads IDTrabalhador, Cpf, matricula and nmTrab from each S2200Mapping,
                ' together with the common protocol, message, operation, receipt and IdESocial
                ' fields.
                Dim listEsocialSucessos As List(Of S2200Mapping) = New S2200Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S2200"
                    ' Descricao is empty here and in every later branch. Only the table events
                    ' from S1000 to S1070 carry a fixed description.
                    eventoRetorno.Descricao = ""
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtAdmissao/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' IDTrabalhador is joined with &, which turns Nothing into empty text. A
                    ' record without a worker id, with CPF c, registration m and name n, therefore
                    ' gives " - c - m - n" instead of failing.
                    eventoRetorno.Observacao = sucessoItem.IDTrabalhador & " - " + sucessoItem.Cpf + " - " + sucessoItem.matricula + " - " + sucessoItem.nmTrab
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S2205" Then
                ' S2205 reads IDTrabalhador, Cpf and nmTrab besides the common fields, and takes
                ' the row's Id from idESocial.
                Dim listEsocialSucessos As List(Of S2205Mapping) = New S2205Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S2205"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    ' evtAltCadastral belongs to S2205, while S2206 uses evtAltContratual. Apart
                    ' from that segment and the registration number shown by S2206, the two
                    ' branches build the same row.
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtAltCadastral/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' S2205 shows no registration number; only id, CPF and name.
                    eventoRetorno.Observacao = sucessoItem.IDTrabalhador & " - " + sucessoItem.Cpf + " - " + sucessoItem.nmTrab
                    eventoRetorno.Id = sucessoItem.idESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S2206" Then
                Dim listEsocialSucessos As List(Of S2206Mapping) = New S2206Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S2206"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtAltContratual/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' Worker 15 with CPF c, registration m and name n gives "15 - c - m - n".
                    ' S2190, S2200, S2299, S2300, S2306 and S2399 use this same four-part layout.
                    eventoRetorno.Observacao = sucessoItem.IDTrabalhador & " - " + sucessoItem.Cpf + " - " + sucessoItem.matricula + " - " + sucessoItem.nmTrab
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S2230" Then
                ' S2230 reads IDTrabalhador, nmTrab, Cpf, matricula, IDAfastamento, IDFerias and
                ' idESocial besides the common fields. It is the only branch whose observation
                ' depends on a test.
                Dim listEsocialSucessos As List(Of S2230Mapping) = New S2230Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S2230"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    ' With version v this gives ".../evtAfastTemp/v". The namespace is the same
                    ' whichever of the two observation labels the record gets.
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtAfastTemp/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' A record with IDAfastamento set is labelled as a leave. Any other record is
                    ' labelled with IDFerias, with no check that IDFerias is set either.
                    If IsNothing(sucessoItem.IDAfastamento) = False Then
                        ' The ids are joined with &, so they need not be strings. Worker 15 with
                        ' leave 7 gives "IDTrabalhador: 15 | Nome: n | CPF:c | Matricula: m |
                        ' IDAfastamento: 7".
                        eventoRetorno.Observacao = "IDTrabalhador: " & sucessoItem.IDTrabalhador & " | Nome: " + sucessoItem.nmTrab + " | CPF:" + sucessoItem.Cpf + " | Matricula: " + sucessoItem.matricula + " | IDAfastamento: " & sucessoItem.IDAfastamento
                    Else
                        ' When IDAfastamento is Nothing, this label is used. If IDFerias is
                        ' Nothing as well, & gives empty text for it, so the label ends in
                        ' "IDFerias: ".
                        eventoRetorno.Observacao = "IDTrabalhador: " & sucessoItem.IDTrabalhador & " | Nome: " + sucessoItem.nmTrab + " | CPF:" + sucessoItem.Cpf + " | Matricula: " + sucessoItem.matricula + " | IDFerias: " & sucessoItem.IDFerias
                    End If

                    eventoRetorno.Id = sucessoItem.idESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S2231" Then
                ' S2231 reads IDTrabalhador, cpf and nmTrab besides the common fields, and shows
                ' no registration number.
                Dim listEsocialSucessos As List(Of S2231Mapping) = New S2231Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S2231"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtCessao/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' Worker 15 with CPF c and name n gives "15 - c - n", the three-part layout
                    ' that S2205 and S2298 also use.
                    eventoRetorno.Observacao = sucessoItem.IDTrabalhador & " - " + sucessoItem.cpf + " - " + sucessoItem.nmTrab
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S2298" Then
                Dim listEsocialSucessos As List(Of S2298Mapping) = New S2298Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S2298"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    ' evtReintegr is the namespace segment for S2298. Its observation below reads
                    ' Cpf and nmTrab but no registration number.
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtReintegr/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    eventoRetorno.Observacao = sucessoItem.IDTrabalhador & " - " + sucessoItem.Cpf + " - " + sucessoItem.nmTrab
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S2299" Then
                ' S2299 reads IDTrabalhador, cpf, matricula and nmTrab, with the same common
                ' fields as the other worker branches.
                Dim listEsocialSucessos As List(Of S2299Mapping) = New S2299Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S2299"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    ' With version v the namespace becomes ".../evtDeslig/v". As elsewhere, the
                    ' version part comes from the XSD name and VersaoEsocial, not from the record.
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtDeslig/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    eventoRetorno.Observacao = sucessoItem.IDTrabalhador & " - " + sucessoItem.cpf + " - " + sucessoItem.matricula + " - " + sucessoItem.nmTrab
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S2300" Then
                ' S2300 opens the branches whose segments start with evtTSV (S2300, S2306 and
                ' S2399). All three read IDTrabalhador, a CPF member, matricula and nmTrab for the
                ' four-part worker label.
                Dim listEsocialSucessos As List(Of S2300Mapping) = New S2300Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S2300"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtTSVInicio/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    eventoRetorno.Observacao = sucessoItem.IDTrabalhador & " - " + sucessoItem.Cpf + " - " + sucessoItem.matricula + " - " + sucessoItem.nmTrab
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S2306" Then
                Dim listEsocialSucessos As List(Of S2306Mapping) = New S2306Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S2306"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    ' evtTSVAltContr is the S2306 segment. Only this segment and the Nome literal
                    ' set S2306 rows apart from S2300 rows.
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtTSVAltContr/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    eventoRetorno.Observacao = sucessoItem.IDTrabalhador & " - " + sucessoItem.Cpf + " - " + sucessoItem.matricula + " - " + sucessoItem.nmTrab
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S2399" Then
                Dim listEsocialSucessos As List(Of S2399Mapping) = New S2399Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S2399"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtTSVTermino/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    eventoRetorno.Observacao = sucessoItem.IDTrabalhador & " - " + sucessoItem.cpf + " - " + sucessoItem.matricula + " - " + sucessoItem.nmTrab
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S2400" Then
                ' S2400 reads Cpf and nmBenefic from each S2400Mapping, and no worker id, besides
                ' the common fields.
                Dim listEsocialSucessos As List(Of S2400Mapping) = New S2400Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S2400"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    ' evtCdBenefIn here and evtCdBenIn in S2410 differ only by "ef", as do
                    ' evtCdBenefAlt (S2405) and evtCdBenAlt (S2416). Each branch must keep its own
                    ' segment.
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenefIn/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' The benefit-holder events S2400 and S2405 show the beneficiary's CPF and
                    ' name instead of a worker id: "CPF: c - Nome: n".
                    eventoRetorno.Observacao = "CPF: " + sucessoItem.Cpf + " - Nome: " + sucessoItem.nmBenefic
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S2405" Then
                Dim listEsocialSucessos As List(Of S2405Mapping) = New S2405Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S2405"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenefAlt/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' CPF c and beneficiary name n give "CPF: c - Nome: n", built only with +, so
                    ' both members are joined as text.
                    eventoRetorno.Observacao = "CPF: " + sucessoItem.Cpf + " - Nome: " + sucessoItem.nmBenefic
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S2410" Then
                ' S2410 reads IDTrabalhador, Cpf, nmBeneficiario and nrBeneficio. The name member
                ' here is nmBeneficiario, not nmBenefic as in S2400 and S2405.
                Dim listEsocialSucessos As List(Of S2410Mapping) = New S2410Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S2410"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenIn/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' Worker 15 with CPF c, beneficiary b and benefit number k gives "15 - c - b -
                    ' k".
                    eventoRetorno.Observacao = sucessoItem.IDTrabalhador & " - " + sucessoItem.Cpf + " - " + sucessoItem.nmBeneficiario + " - " + sucessoItem.nrBeneficio
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S2416" Then
                ' S2416 reads the same four members as S2410 (IDTrabalhador, Cpf, nmBeneficiario,
                ' nrBeneficio) and differs from it only in Nome and the evtCdBenAlt segment.
                Dim listEsocialSucessos As List(Of S2416Mapping) = New S2416Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S2416"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenAlt/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    eventoRetorno.Observacao = sucessoItem.IDTrabalhador & " - " + sucessoItem.Cpf + " - " + sucessoItem.nmBeneficiario + " - " + sucessoItem.nrBeneficio
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S2418" Then
                Dim listEsocialSucessos As List(Of S2418Mapping) = New S2418Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S2418"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    ' evtReativBen is the S2418 segment. With version v the namespace is
                    ' ".../evtReativBen/v".
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtReativBen/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    eventoRetorno.Observacao = sucessoItem.IDTrabalhador & " - " + sucessoItem.Cpf + " - " + sucessoItem.nmBeneficiario + " - " + sucessoItem.nrBeneficio
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S2420" Then
                Dim listEsocialSucessos As List(Of S2420Mapping) = New S2420Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S2420"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    ' evtCdBenTerm is the S2420 segment, the last of the benefit events in this
                    ' chain.
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenTerm/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' S2410, S2416, S2418 and S2420 share this layout. Worker 15 with CPF c,
                    ' beneficiary b and benefit k gives "15 - c - b - k".
                    eventoRetorno.Observacao = sucessoItem.IDTrabalhador & " - " + sucessoItem.Cpf + " - " + sucessoItem.nmBeneficiario + " - " + sucessoItem.nrBeneficio
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S3000" Then
                ' S3000 reads tpEvento and Cpf besides the common fields. Its rows describe
                ' exclusions, yet they are built with the same fixed success status as the other
                ' branches.
                Dim listEsocialSucessos As List(Of S3000Mapping) = New S3000Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S3000"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    ' With version v the namespace is ".../evtExclusao/v". As in every branch, the
                    ' XSD name below comes from the same eventoXml lookup.
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtExclusao/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    ' IDOperacao is copied from the S3000 record just as in the other branches;
                    ' nothing here forces a particular operation for exclusion events.
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' S3000 identifies the row only by tpEvento and CPF, so two rows of the same
                    ' type for the same CPF look alike.
                    eventoRetorno.Observacao = "Evento: " + sucessoItem.tpEvento + " - Cpf: " + sucessoItem.Cpf
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S1200" Then
                ' The chain is not in numeric order: the periodic events from S1200 follow S3000,
                ' and S2210 to S2240 come last. The order does not change the result, because the
                ' codes are distinct and each branch returns. S1200 reads perApur, cpf and nome.
                Dim listEsocialSucessos As List(Of S1200Mapping) = New S1200Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S1200"
                    eventoRetorno.Descricao = ""
                    ' For the periodic events perApur fills IniValid, so that column shows the
                    ' reporting period rather than a validity start.
                    eventoRetorno.IniValid = sucessoItem.perApur
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    ' evtRemun is the S1200 segment. The S1202 and S1207 branches below use
                    ' evtRmnRPPS and evtBenPrRP.
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtRemun/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' This label has no space after "Nome:", unlike the S1202, S5001 and other
                    ' branches.
                    eventoRetorno.Observacao = "Cpf: " + sucessoItem.cpf + " - Nome:" + sucessoItem.nome
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S1202" Then
                ' S1202 reads perApur, cpf and nome. perApur fills IniValid as in the other
                ' periodic branches.
                Dim listEsocialSucessos As List(Of S1202Mapping) = New S1202Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S1202"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.IniValid = sucessoItem.perApur
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtRmnRPPS/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' CPF c and name n give "Cpf: c - Nome: n". S5001, S5002 and S5003 use the
                    ' same layout.
                    eventoRetorno.Observacao = "Cpf: " + sucessoItem.cpf + " - Nome: " + sucessoItem.nome
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S1207" Then
                ' S1207 reads perApur, Cpf, nome and indApuracao. It is the only periodic branch
                ' that shows the period both in IniValid and in its observation.
                Dim listEsocialSucessos As List(Of S1207Mapping) = New S1207Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S1207"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.IniValid = sucessoItem.perApur
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    ' With version v the namespace is ".../evtBenPrRP/v".
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtBenPrRP/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' indApuracao is joined with &, so it need not be a string. CPF c, name n,
                    ' indApuracao 1 and period p give "CPF: c - Nome: n - IndApuracao: 1 -
                    ' Periodo: p".
                    eventoRetorno.Observacao = "CPF: " + sucessoItem.Cpf + " - Nome: " + sucessoItem.nome + " - IndApuracao: " & sucessoItem.indApuracao & " - Periodo: " + sucessoItem.perApur
                    eventoRetorno.Id = sucessoItem.IdESocial
                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S1210" Then
                ' S1210 reads perApur, Cpf and nome. Its observation joins the name without a
                ' label.
                Dim listEsocialSucessos As List(Of S1210Mapping) = New S1210Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S1210"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.IniValid = sucessoItem.perApur
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    ' evtPgtos is the S1210 segment.
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtPgtos/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' S1210 puts the name after the CPF with no "Nome:" label.
                    eventoRetorno.Observacao = "Cpf: " + sucessoItem.Cpf + " - " + sucessoItem.nome
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S1299" Then
                ' S1299 reads perApur, indApuracao and idTipoRetorno besides the common fields. It
                ' is the only mapping read for its own return value.
                Dim listEsocialSucessos As List(Of S1299Mapping) = New S1299Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S1299"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.IniValid = sucessoItem.perApur
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    ' With version v the namespace is ".../evtFechaEvPer/v".
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtFechaEvPer/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    ' S1299 is the only branch that takes idTipoRetorno from the record instead of
                    ' fixing it at 1.
                    eventoRetorno.idTipoRetorno = sucessoItem.idTipoRetorno
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' The text has two spaces before "perApur". indApuracao 1 and period p give
                    ' "indApuracao: 1 -  perApur: p".
                    eventoRetorno.Observacao = "indApuracao: " & sucessoItem.indApuracao & " -  perApur: " + sucessoItem.perApur
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S1298" Then
                ' S1298 reads perApur and indApuracao. Its namespace segment evtReabreEvPer is the
                ' only thing, besides Nome and the return value, that sets it apart from S1299.
                Dim listEsocialSucessos As List(Of S1298Mapping) = New S1298Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S1298"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.IniValid = sucessoItem.perApur
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtReabreEvPer/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    ' Unlike S1299, this branch fixes idTipoRetorno at the success value, so every
                    ' S1298 row carries it whatever its record holds.
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' This is the same label as S1299, with the two spaces. indApuracao 1 and
                    ' period p give "indApuracao: 1 -  perApur: p".
                    eventoRetorno.Observacao = "indApuracao: " & sucessoItem.indApuracao & " -  perApur: " + sucessoItem.perApur
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S5001" Then
                ' S5001 reads perApur, Cpf and nome besides the common fields.
                Dim listEsocialSucessos As List(Of S5001Mapping) = New S5001Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S5001"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.IniValid = sucessoItem.perApur
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    ' evtBasesTrab is the S5001 segment. With version v the namespace is
                    ' ".../evtBasesTrab/v".
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtBasesTrab/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' CPF c and name n give "Cpf: c - Nome: n".
                    eventoRetorno.Observacao = "Cpf: " + sucessoItem.Cpf + " - Nome: " + sucessoItem.nome
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S5002" Then
                ' S5002 reads perApur, cpf and nome. The member spelling cpf differs only in case
                ' from Cpf in S5001, which Visual Basic accepts.
                Dim listEsocialSucessos As List(Of S5002Mapping) = New S5002Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S5002"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.IniValid = sucessoItem.perApur
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    ' evtIrrfBenef is the S5002 segment.
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtIrrfBenef/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    eventoRetorno.Observacao = "Cpf: " + sucessoItem.cpf + " - Nome: " + sucessoItem.nome
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S5003" Then
                ' S5003 reads perApur, Cpf and nome, and builds the same observation layout as
                ' S5001.
                Dim listEsocialSucessos As List(Of S5003Mapping) = New S5003Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S5003"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.IniValid = sucessoItem.perApur
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    ' With version v the namespace is ".../evtBasesFGTS/v".
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtBasesFGTS/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    eventoRetorno.Observacao = "Cpf: " + sucessoItem.Cpf + " - Nome: " + sucessoItem.nome
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S5011" Then
                ' S5011 reads perApur and nrInsc. It opens the three branches (S5011, S5012,
                ' S5013) whose rows have no worker at all.
                Dim listEsocialSucessos As List(Of S5011Mapping) = New S5011Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S5011"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.IniValid = sucessoItem.perApur
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    ' evtCS is the S5011 segment.
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtCS/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' nrInsc is shown under the label "Cnpj" whatever kind of registration number
                    ' it holds. Period p and number r give "PerApur: p - Cnpj: r".
                    eventoRetorno.Observacao = "PerApur: " + sucessoItem.perApur + " - Cnpj: " + sucessoItem.nrInsc
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S5012" Then
                ' S5012 reads perApur and nrInsc, like S5011 and S5013.
                Dim listEsocialSucessos As List(Of S5012Mapping) = New S5012Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S5012"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.IniValid = sucessoItem.perApur
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    ' With version v the namespace is ".../evtIrrf/v".
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtIrrf/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' Period p and registration r give "PerApur: p - Cnpj: r". The period
                    ' therefore shows both here and in IniValid.
                    eventoRetorno.Observacao = "PerApur: " + sucessoItem.perApur + " - Cnpj: " + sucessoItem.nrInsc
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S5013" Then
                ' S5013 reads perApur and nrInsc besides the common fields.
                Dim listEsocialSucessos As List(Of S5013Mapping) = New S5013Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S5013"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.IniValid = sucessoItem.perApur
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    ' evtFGTS is the S5013 segment.
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtFGTS/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    eventoRetorno.Observacao = "PerApur: " + sucessoItem.perApur + " - Cnpj: " + sucessoItem.nrInsc
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S2210" Then
                ' S2210 reads IDTrabalhador, nome and IDAcidente. It sits near the end of the
                ' chain although its code is lower than the periodic events above.
                Dim listEsocialSucessos As List(Of S2210Mapping) = New S2210Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S2210"
                    eventoRetorno.Descricao = ""
                    ' S2210, S2220 and S2240 set IniValid to an empty string explicitly, while
                    ' other non-periodic worker events leave it unassigned.
                    eventoRetorno.IniValid = ""
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    ' With version v the namespace is ".../evtCAT/v".
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtCAT/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' The ids are joined with &, so they need not be strings. Worker 15 and
                    ' accident 3 give "IDTrabalhador: 15 - Nome: n - IDAcidente: 3".
                    eventoRetorno.Observacao = "IDTrabalhador: " & sucessoItem.IDTrabalhador & " - Nome: " + sucessoItem.nome + " - IDAcidente: " & sucessoItem.IDAcidente
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S2220" Then
                ' S2220 reads IDTrabalhador, nome and IDExame besides the common fields.
                Dim listEsocialSucessos As List(Of S2220Mapping) = New S2220Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S2220"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.IniValid = ""
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    ' evtMonit is the S2220 segment.
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtMonit/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' Worker 15 and exam 4 give "IDTrabalhador: 15 - Nome: n - IDExame: 4".
                    eventoRetorno.Observacao = "IDTrabalhador: " & sucessoItem.IDTrabalhador & " - Nome: " + sucessoItem.nome + " - IDExame: " & sucessoItem.IDExame
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                Return listaRetorno

            ElseIf Evento = "S2240" Then
                ' S2240 reads IDTrabalhador, nmTrab, IDRisco and cpf. Worker 15 with risk 2, name
                ' n and CPF c gives "IDTrabalhador: 15 - Nome: n - IDRisco: 2 - Cpf: c".
                Dim listEsocialSucessos As List(Of S2240Mapping) = New S2240Business().ListESocialSucesso

                Dim listaRetorno As List(Of Evento) = New List(Of Evento)

                For Each sucessoItem In listEsocialSucessos
                    Dim eventoRetorno As New Evento
                    eventoRetorno.Nome = "S2240"
                    eventoRetorno.Descricao = ""
                    eventoRetorno.IniValid = ""
                    eventoRetorno.Grupo = CStr(New Utils().GetGrupo(eventoRetorno.Nome))
                    ' With version v the namespace is ".../evtExpRisco/v".
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtExpRisco/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), [Shared].VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = sucessoItem.Protocolo
                    eventoRetorno.XmlRetorno = sucessoItem.mensagemProcessamento
                    eventoRetorno.IDOperacao = sucessoItem.IDOperacao
                    eventoRetorno.SituacaoEnvio = "Concluído"
                    eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoRetorno.NumeroRecibo = sucessoItem.numeroRecibo
                    ' S2240 reads the name from nmTrab, whereas S2210 and S2220 use nome. The CPF
                    ' is placed last.
                    eventoRetorno.Observacao = "IDTrabalhador: " & sucessoItem.IDTrabalhador & " - Nome: " + sucessoItem.nmTrab + " - IDRisco: " & sucessoItem.IDRisco & " - Cpf: " + sucessoItem.cpf
                    eventoRetorno.Id = sucessoItem.IdESocial

                    listaRetorno.Add(eventoRetorno)
                Next
                ' This is the last branch tested. Any other code passes End If without a Return,
                ' and the function ends with Nothing, the same value an error gives.
                Return listaRetorno


            End If

        Catch ex As Exception
            ' ex.ToString includes the exception type, message and stack trace. MsgBox blocks
            ' until the user closes it, and only then is Nothing returned.
            MsgBox(ex.ToString)
            ' The same Nothing also ends a call with an unhandled code, so a caller cannot tell
            ' from the result alone whether an error happened; only the message box shows it.
            Return Nothing
        End Try
    End Function

#End Region

End Class
