' Loads the firm's payroll and contribution settings for the company, firm, year and month
' currently held in Shared, renaming AFPAI02 columns to S5002FolhaFirma properties. Returns
' Nothing when nothing matches or the query fails, so callers must check for Nothing before
' reading any setting.
Imports System.Data.SqlClient
Imports Dapper

Public Class FirmaBusiness

    Public Function GetFirma() As S5002FolhaFirma
        Try
            ' Reads from the banco connection, not the bancoESocial one used for the eSocial
            ' tables elsewhere.
            Using db As SqlConnection = (New BraleLio.Connection).banco
                ' Aliases must match S5002FolhaFirma property names for Dapper to fill them. BRAZAO has
                ' no join condition, so each AFPAI02 match pairs with every BRAZAO row, and
                ' FirstOrDefault keeps the first pair.
                Dim firma As S5002FolhaFirma = db.Query(Of S5002FolhaFirma)("SELECT CODFIRMA AS Codigo, CODEMP, ANO, MES, NOMFIRMA AS NOME, ENDER AS Endereco, Bairro, CIDADE, Numero, UF AS Estado, CEP, CGC AS CNPJ, DDD, DDDFONE AS Telefone, EMail, Ano, BRAZAO, ObgPatronal AS ObrigacaoPatronal, FGTS_ESTATUT AS RPPSRecolherFGTS, FMSS AS RPPSPorcentagemPatronal, Deducao_Fmss AS RPPSDeduzSalarioFamilia, " &
                                                                  "DedSFINSS AS INSSDeduzSalarioFamilia, RECOLPAT_INSS AS INSSIsencaoPatronal, INSS AS INSSPorcentagemPatronal, TaxaAtuarial AS RPPSDeficitAtuarial, PatAdi13RPPS AS RPPSPatronalAdiantamento, PatAdi13RGPS AS INSSPatronalAdiantamento, " &
                                                                  "CalculaMaternidade AS RPPSCalculaMaternidade, ProrrogacaoMaternidade AS ProrrogacaoMaternidade, RATAJUSTADO, ALIQSAT AS AliquotaRAT, ADMINIST AS RPPSTaxaAdministrativa, " &
                                                                  "Adiantamento13, QuinquenioPercentual, MesFechamento13, Complemento, IdadeSF AS IdadeSalarioFamilia, TIPO_PREV, FaixaPosterior, ApenasIRRF13ad, CodEstabelecimento " &
                                                                  "FROM AFPAI02, BRAZAO " &
                                                                  "WHERE CODEMP = @Empresa AND CODFIRMA = @Firma AND ANO = @Ano AND MES = @Mes ",
                 New With {
                            .Empresa = [Shared].Empresa,
                            .Firma = [Shared].Firma,
                            .Ano = [Shared].Ano,
                            .Mes = [Shared].Mes
                }).FirstOrDefault
                ' Nothing here means no AFPAI02 row for these four keys, or no BRAZAO row at all,
                ' since the cross join then yields nothing.
                Return firma
            End Using
        Catch ex As Exception
            ' The fixed message hides the exception details, and callers cannot tell a failure
            ' from a missing firm because both return Nothing.
            MsgBox("Erro ao carregar os dados da empresa!", MsgBoxStyle.Information)
            Return Nothing
        End Try
    End Function

End Class
