''' <summary>
''' idTipoRetorno values under the names S2400Business uses; the numbers are those of Utils.TipoRetorno
''' (the rows SysTabela seeds in tiposRetorno).
''' </summary>
Public Enum ESocialTipoRetorno
    EnvioProcessado = Utils.TipoRetorno.SUCESSO
    EnvioRejeitado = Utils.TipoRetorno.REJEITADOS
    AguardandoProcessamento = Utils.TipoRetorno.AGUARDANDO_PROCESSAMENTO
    AguardandoEnvio = Utils.TipoRetorno.NAO_GERADO
End Enum
