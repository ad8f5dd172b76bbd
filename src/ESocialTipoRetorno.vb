''' <summary>
''' idTipoRetorno values, numbered as the rows SysTabela seeds in tiposRetorno (the same numbers as
''' Utils.TipoRetorno).
''' </summary>
Public Enum ESocialTipoRetorno
    EnvioProcessado = 1
    EnvioRejeitado = 2
    AguardandoProcessamento = 3
    AguardandoEnvio = 4
End Enum
