' Fetches combo-box entries for event codes S5001, S5002, S5003, S5011, S5012 and S5013, each with
' its code and a "code - Descricao" label, ordered by code; errors show a message box and return
' Nothing.
Imports System.Data.SqlClient
Imports Dapper

Public Class RelatorioConferenciaBusiness
    Public Function ListaCombo() As List(Of RelatorioConferenciaComboBox)
        Try
            Using dbEsocial As SqlConnection = New Connection().bancoESocial
                Dim sql = "SELECT evento, evento + ' - ' + Descricao as nome FROM nomeEventosEsocial WHERE Evento in ('S5001','S5002','S5003','S5011','S5012','S5013') order by evento"
                Dim listRelatoriosConferencia = dbEsocial.Query(Of RelatorioConferenciaComboBox)(sql).ToList
                Return listRelatoriosConferencia
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

End Class
