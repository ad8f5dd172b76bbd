' Reads and writes transmission event rows in TransmissaoEventos through Dapper on the inherited
' banco connection. On errors, Insert and Update return False and ListFromEvento returns Nothing.
Imports Dapper

Public Class TransmissaoEventoBusiness

    Inherits Connection

    Friend Function Insert(ByVal evento As Evento) As Boolean

        Try
            ' The event's own properties become parameters, and the three added ones fill the
            ' audit columns.
            Dim parametros As New DynamicParameters(evento)
            parametros.Add("@usuario", [Shared].Usuario)
            parametros.Add("@maquina", Environment.MachineName)
            parametros.Add("@datahora", CStr(Now))
            ' The insert and SCOPE_IDENTITY run as one batch, so the identity read belongs to this
            ' row, and it overwrites evento.Id.
            evento.Id = banco.ExecuteScalar(Of Integer)("insert into TransmissaoEventos (evento, id, xml, operacao, iniValid, fimValid, xmlRetorno, xmlRetornoConsulta, protocolo, status, usuario, maquina, datahora) values (@evento, @id, @xml, @operacao, @iniValid, @fimValid, @xmlRetorno, @xmlRetornoConsulta, @protocolo, @status, @usuario, @maquina, @datahora);
            SELECT CAST(SCOPE_IDENTITY() as int)", parametros)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Friend Function Update(ByVal transmissaoEvento As TransmissaoEvento) As Boolean

        Try
            ' Only the query reply and the status change, on the row matched by the object's id.
            banco.Execute("update TransmissaoEventos set xmlRetornoConsulta = @xmlRetornoConsulta, status = @status where id = @id", transmissaoEvento)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Friend Function ListFromEvento(ByVal evento As String) As TransmissaoEvento

        Try
            ' Rows sort by the last five characters of IdEvento as text, and Last takes the
            ' highest one; with no rows Last throws InvalidOperationException.
            Dim transmissaoEvento = banco.Query(Of TransmissaoEvento)("select * from TransmissaoEventos where evento = @evento order by right(IdEvento, 5)", New With {.evento = evento}).Last
            Return transmissaoEvento
        Catch ex As InvalidOperationException
            Return Nothing
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

End Class
