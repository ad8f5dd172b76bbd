''' <summary>The data rules the jobs rest on, through the program's own data code.</summary>
Public Class DadosTests

    <Fact>
    Public Sub VersoesXsdSemOBancoCentralDevolvemNothing()
        NovoPrincipal()
        Dim servidor = [Shared].WebIp
        [Shared].WebIp = "127.0.0.2"
        Try
            Assert.Null(New XSDVersaoBusiness().Get())
        Finally
            [Shared].WebIp = servidor
        End Try
        Assert.Contains(New XSDVersaoBusiness().Get(), Function(x) x.Schema = "evtTabLotacao" AndAlso x.Versao = "v_S_01_03_00")
    End Sub

    ''' <summary>
    ''' The first start's synchronization, from behind its support password: the same GUID goes to the central
    ''' MySQL database and to the eSocial database, and both read it back as the latest.
    ''' </summary>
    <Fact>
    Public Sub SincronizacaoGravaOMesmoGuidNosDoisBancos()
        NovoPrincipal()
        Dim sincronizacao = Guid.NewGuid()
        Dim inicio = Date.Now
        Try
            Utils.GravaSincronizacaoBancoEsocialSQLSERVER(sincronizacao, inicio, Nothing, Utils.GetLocalIPAddress(), [Shared].cnpjGravalog, [Shared].mac)
            Utils.GravaSincronizacaoBancoEsocialMysql(sincronizacao, inicio, Nothing, Utils.GetLocalIPAddress(), [Shared].cnpjGravalog, [Shared].mac)
            Assert.Equal(1, Utils.EnviarPrimeiraVezMysql())
            Assert.Equal(1, Utils.EnviarPrimeiraVezSqlServer())
            Assert.Equal(sincronizacao.ToString(), Utils.RetornaGuidMysql())
            Assert.Equal(sincronizacao.ToString(), Utils.RetornaGuidSqlServer())
        Finally
            ' Not left behind: a later start still meets the first synchronization's password.
            Dim apagar = "DELETE FROM sincronizacoesesocialdados WHERE CodigoGuid = @guid"
            Using mysql = New Connection().bancoMysql
                mysql.Execute(apagar, New With {.guid = sincronizacao.ToString()})
            End Using
            Consulta(Of Integer)(apagar, New With {.guid = sincronizacao.ToString()})
        End Try
    End Sub

End Class
