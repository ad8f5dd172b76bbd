' Classifies one dismissed worker's month by comparing that worker's recorded INSS base and
' withholding against the INSS ceiling, rate and deduction stored for the period. All queries run
' through Dapper on one connection, keyed on the class's Empresa, Ano and Mes, which must be set
' before the call. It returns 3 at or above the ceiling, and 1 or 2 by whether recomputed INSS
' matches what was withheld. It returns 0 on any error or when the base is not positive.
Imports System.Data.SqlClient
Imports System.Web.Services.Protocols
Imports System.ServiceModel
Imports BraleLio.ServiceReference1
Imports System.Xml.XPath
Imports System.Security.Cryptography.X509Certificates
Imports System.Web.Services.Description
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports Dapper

Partial Public Class S2299Business

#Region "Funções Auxiliares"


    Public Function RetornaIndMv(IDTrabalhador As Integer) As Integer
        Dim ss As String
        Try


            Using banco = New Connection().banco
                Dim parametros = New With {Empresa, Ano, Mes}

                ss = "SELECT AFPAI01.SMTAB_04 as valorMaximoInss from AFPAI01 where AFPAI01.CODEMP = @Empresa and AFPAI01.ANO = @Ano and AFPAI01.mes = @Mes" & ""
                ' SingleOrDefault yields 0 when no row matches and throws when several do, which
                ' the Catch turns into 0.
                Dim valorMaximoInss = banco.Query(Of Decimal)(ss, parametros).SingleOrDefault


                ss = "SELECT AFPAI01.DeduINSS_04 as valorDeducaoInss from AFPAI01 where AFPAI01.CODEMP = @Empresa and AFPAI01.ANO = @Ano and AFPAI01.mes = @Mes" & ""
                Dim valorDeducaoInss = banco.Query(Of Decimal)(ss, parametros).SingleOrDefault


                ss = "SELECT AFPAI01.ALIQTAB_04 AS valorAliquota FROM AFPAI01 WHERE AFPAI01.CODEMP = @Empresa AND AFPAI01.ANO = @Ano AND AFPAI01.mes = @Mes" & ""
                Dim valorAliquota = banco.Query(Of Decimal)(ss, parametros).SingleOrDefault

                ss = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI09.CHAPA, tbinssemp.baseinss as valorBaseInss, tbinssemp.valorinss FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA INNER JOIN tbinssemp ON AFPAI07.CODEMP = tbinssemp.codemp AND AFPAI07.CODFIRMA = tbinssemp.codfirma AND AFPAI07.ANO = tbinssemp.ANO AND AFPAI07.MES = tbinssemp.MES AND AFPAI07.CHAPA = tbinssemp.chapa WHERE( AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND ( AFPAI07.DTDEMISSAO IS NOT NULL) AND afpai07.ATIVID = 1 ) AND ( afpai07.CategoriaEsocial NOT IN ( 201, 202, 304, 305, 308, 401, 410, 721, 722, 723, 731, 734, 738, 761, 771, 901, 902 ) ) ORDER BY AFPAI09.ID"

                ' Rows for every dismissed worker of the period are loaded, and the sums below
                ' keep only the requested ID; a worker with several rows has them added together.
                Dim listaDados = banco.Query(Of S2299RetornaIndMv)(ss, parametros).ToList

                Dim totalBaseSemMV As Decimal = listaDados.Where(Function(dados) dados.IDTrabalhador = IDTrabalhador).Sum(Function(dados) dados.valorBaseInss)


                Dim totInssRetFontes As Decimal = listaDados.Where(Function(dados) dados.IDTrabalhador = IDTrabalhador).Sum(Function(dados) dados.valorinss)

                If totalBaseSemMV > 0 And totalBaseSemMV >= valorMaximoInss Then
                    Return 3
                End If

                If totalBaseSemMV > 0 And totalBaseSemMV < valorMaximoInss Then
                    ' For example, a base of 3000, a rate of 14 and a deduction of 181.18 give
                    ' 238.82; with 240 withheld the difference is -1.18, inside the band, so 1.
                    Dim totValorInss_M = (totalBaseSemMV * (valorAliquota / 100) - valorDeducaoInss)
                    Dim diferenca = (totValorInss_M - totInssRetFontes)
                    If diferenca > -5 And diferenca < 5 Then Return 1 Else Return 2
                End If


            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return 0
        End Try

    End Function

#End Region

End Class
