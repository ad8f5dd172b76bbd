''' <summary>
''' Holds a flat set of read-write, auto-implemented values with no logic, validation or defaults of
''' its own; the Integer? and Date? members start as Nothing, so a caller can tell an unset number
''' or date from zero or a real date, whereas retornoProcessamento starts as False, excluido can be
''' Nothing, True or False, and every String member stays Nothing until assigned.
''' </summary>
Public Class S2410Mapping

    Property IDTrabalhador As Integer?
    Property indRetif As Integer?
    Property nrRecibo As String
    Property tpAmb As Integer?
    Property procEmi As Integer?
    Property verProc As String
    Property tpInsc As Integer?
    Property nrInsc As String
    Property nmBeneficiario As String
    Property Cpf As String
    Property tipoMovimento As Integer?
    Property matricula As String
    Property cnpjOrigem As String
    Property cadIni As String
    Property indSitBenef As Integer?
    Property nrBeneficio As String
    Property dtIniBeneficio As Date?
    Property dtPublic As Date?
    Property tpBeneficio As String
    Property tpPlanRP As Integer?
    Property dsc As String
    Property indDecJud As String
    Property tpPenMorte As String
    Property cpfInst As String
    Property dtInst As Date?
    Property cnpjOrgaoAnt_sucessaoBenef As String
    Property nrBeneficioAnt_sucessaoBenef As String
    Property dtTransf_sucessaoBenef As Date?
    Property observacao_sucessaoBenef As String
    Property cpfAnt_mudancaCPF As String
    Property nrBeneficioAnt_mudancaCPF As String
    Property dtAltCPF_mudancaCPF As Date?
    Property observacao_mudancaCPF As String
    Property dtTermBeneficio As Date?
    Property mtvTermino As String
    Property IdESocial As String
    Property Protocolo As String
    Property retornoProcessamento As Boolean
    Property mensagemProcessamento As String
    Property idTipoRetorno As Integer?
    Property numeroRecibo As String
    Property IDOperacao As Integer?
    Property dataHora As Date?
    Property Usuario As String
    Property Maquina As String
    Property excluido As Boolean?
    Property versaoEsocial As String
End Class
