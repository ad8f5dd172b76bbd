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

End Class
