''' <summary>
''' IDOperacao values, numbered as the rows SysTabela seeds in Operacao.
''' </summary>
Public Enum AcaoTela
    Incluir = 1
End Enum
