' Reads the distinct calculation type and movement pairs stored for the Empresa, Firma, Ano and
' Mes values.
Imports System.Xml.Serialization
Imports Dapper
Imports System.Web.UI
Imports BraleLio.[Shared]

Partial Public Class S1200Business
    Public Function GetTipoMovimento() As List(Of S1200TipoMovimento)

        Try


            Using con = New Connection().banco
                Dim sql As String = "SELECT DISTINCT IDTipoCalculo, Movto " &
                        "FROM Movimento " &
                        "WHERE CodEmp = @Empresa AND CodFirma = @Firma AND ANO = @Ano and mes = @Mes"
                ' Dapper maps each row onto S1200TipoMovimento by column name, and the anonymous
                ' object fills the four @ parameters.
                Dim Movimentos = con.Query(Of S1200TipoMovimento)(sql, New With {.Empresa = Empresa, .Firma = Firma, .Ano = Ano, .Mes = Mes}).ToList()

                Return Movimentos
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)

            ' On failure callers get Nothing, not an empty list.
            Return Nothing
        End Try
    End Function
End Class
