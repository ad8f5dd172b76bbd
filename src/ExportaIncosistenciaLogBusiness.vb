' Builds one text report of the logged eSocial send and return XML for the grid rows passed in. It
' looks up each row's IDSocial in logXML one query at a time, keeps the rows found in grid order,
' then formats each as a block with both documents pretty-printed by BraleLio.Utils.XmlBeautifier.
Imports System.Data.SqlClient
Imports Dapper

Public Class ExportaIncosistenciaLogBusiness

    Public Function BuscarXmlLog(ByVal listaXml As List(Of SituacaoGrid)) As String
        Try
            Dim retorno As String = ""
            Using db As SqlConnection = (New BraleLio.Connection).bancoESocial

                Dim listaRetorno As New List(Of LogXml)
                Dim strSql As String
                Dim item As LogXml

                ' A Nothing list skips the lookups and the method returns an empty string;
                ' duplicate IDSocial values produce duplicate blocks.
                If Not IsNothing(listaXml) Then
                    For Each row In listaXml
                        strSql = "Select * from logXML where id = @id"
                        ' More than one logXML row with the same id makes SingleOrDefault throw,
                        ' so the whole report becomes Nothing after the message box.
                        item = db.Query(Of LogXml)(strSql, New With {.id = row.IDSocial}).SingleOrDefault
                        If Not IsNothing(item) Then
                            listaRetorno.Add(item)
                        End If
                    Next
                End If

                If Not IsNothing(listaRetorno) Then
                    For Each log In listaRetorno
                        Dim xmlUtils As BraleLio.Utils = New BraleLio.Utils
                        ' Both branches write the same block; from the second log on, an extra
                        ' newline is added first, so two logs give block one, a blank line, then
                        ' block two.
                        If Not String.IsNullOrEmpty(retorno) Then
                            retorno &= Environment.NewLine
                            retorno &= "IDEsocial = " & log.id & Environment.NewLine & Environment.NewLine
                            retorno &= "[Arquivo de Envio]" & Environment.NewLine
                            retorno &= xmlUtils.XmlBeautifier(log.xml_envio) & Environment.NewLine & Environment.NewLine
                            retorno &= "[Arquivo de Retorno]" & Environment.NewLine
                            retorno &= xmlUtils.XmlBeautifier(log.xml_retorno) & Environment.NewLine & Environment.NewLine
                            retorno &= " ----------------------------------------------------------------------------------------------------------------------------- " & Environment.NewLine
                        Else
                            retorno = "IDEsocial = " & log.id & Environment.NewLine & Environment.NewLine
                            retorno &= "[Arquivo de Envio]" & Environment.NewLine
                            retorno &= xmlUtils.XmlBeautifier(log.xml_envio) & Environment.NewLine & Environment.NewLine
                            retorno &= "[Arquivo de Retorno]" & Environment.NewLine
                            retorno &= xmlUtils.XmlBeautifier(log.xml_retorno) & Environment.NewLine & Environment.NewLine
                            retorno &= " ----------------------------------------------------------------------------------------------------------------------------- " & Environment.NewLine
                        End If
                    Next
                End If
                ' Rows not found in logXML leave no trace, so an empty string also means none of
                ' the IDs matched.
                Return retorno
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

End Class
