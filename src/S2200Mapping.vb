''' <summary>
''' Holds one record as a flat set of auto-implemented properties with no behaviour of its own, so
''' any code that fills or reads it shares state only through these properties. Value-type fields
''' are nullable, so an unset value stays Nothing rather than becoming zero or a default date.
''' Repeated groups are held in four lists of separate item classes. Single nested groups are
''' flattened into this class with a suffix naming the group, so a name such as tpInsc can appear
''' several times without clashing. The final blocks add processing results and audit data alongside
''' the record fields.
''' </summary>
Public Class S2200Mapping
    ''' <summary>
    ''' No initializer is given, so this stays Nothing until a caller assigns it, as do the other
    ''' properties.
    ''' </summary>
    Public Property IDTrabalhador As Integer?
    Public Property indRetif As Integer?
    Public Property nrRecibo As String
    Public Property tpAmb As Integer?
    Public Property procEmi As Integer?
    Public Property verProc As String
    Public Property tpInsc As Integer?
    Public Property nrInsc As String
    Public Property Cpf As String
    Public Property nmTrab As String
    Public Property sexo As String
    Public Property racaCor As Integer?
    Public Property estCiv As Integer?
    Public Property grauInstr As String
    Public Property nmSoc As String
    ''' <summary>
    ''' The _Trab suffix keeps these birth and nationality fields apart from other groups. Being
    ''' Date?, an absent date is Nothing instead of Date.MinValue.
    ''' </summary>
    Public Property dtNascto_Trab As Date?
    Public Property paisNascto_Trab As String
    Public Property paisNac_Trab As String
    ''' <summary>
    ''' The _brasil suffix separates this address from the fields of the same names in the
    ''' _LocalTempDom group further down.
    ''' </summary>
    Public Property tpLograd_brasil As String
    Public Property dscLograd_brasil As String
    Public Property nrLograd_brasil As String
    Public Property complemento_brasil As String
    Public Property bairro_brasil As String
    Public Property cep_brasil As String
    Public Property codMunic_brasil As Integer?
    Public Property uf_brasil As String
    ''' <summary>
    ''' These flags are Strings, not Booleans, so the text assigned is kept as given and no
    ''' conversion happens here.
    ''' </summary>
    Public Property defFisica As String
    Public Property defVisual As String
    Public Property defAuditiva As String
    Public Property defMental As String
    Public Property defIntelectual As String
    Public Property reabReadap As String
    Public Property infoCota As String
    Public Property observacao As String
    Public Property fonePrinc As String
    Public Property emailPrinc As String
    ''' <summary>
    ''' Starts as Nothing, not an empty list, because no initializer is given. A caller must assign
    ''' a list before adding items. The same holds for the other three lists.
    ''' </summary>
    Public Property listaDependente As List(Of S2200Dependente)
    Public Property matricula As String
    Public Property tpRegTrab As Integer?
    Public Property tpRegPrev As Integer?
    Public Property cadIni As String
    Public Property dtAdm As Date?
    Public Property tpAdmissao As Integer?
    Public Property indAdmissao As Integer?
    Public Property nrProcTrab As String
    Public Property tpRegJor As Integer?
    Public Property natAtividade As Integer?
    ''' <summary>
    ''' An Integer?, unlike the Date? fields, so it holds a number rather than a calendar date.
    ''' </summary>
    Public Property dtBase As Integer?
    Public Property cnpjSindCategProf As String
    Public Property dtOpcFGTS As Date?
    Public Property hipLeg As Integer?
    Public Property justContr As String
    Public Property tpInsc_ideEstabVinc As Integer?
    Public Property nrInsc_ideEstabVinc As String
    Public Property listaIdeTrabSubstituido As List(Of S2200IdeTrabSubstituido)
    Public Property tpInsc_aprend As Integer?
    Public Property nrInsc_aprend As String
    Public Property tpProv As Integer?
    Public Property dtExercicio As Date?
    Public Property tpPlanRP As Integer?
    Public Property indTetoRGPS As String
    Public Property indAbonoPerm As String
    Public Property dtIniAbono As Date?
    Public Property nmCargo As String
    Public Property CBOCargo As String
    Public Property dtIngrCargo As Date?
    Public Property nmFuncao As String
    Public Property CBOFuncao As String
    Public Property acumCargo As String
    Public Property codCateg As Integer?
    ''' <summary>
    ''' Decimal avoids binary floating-point rounding on the amount. Being nullable, a missing value
    ''' stays Nothing rather than 0.
    ''' </summary>
    Public Property vrSalFx As Decimal?
    Public Property undSalFixo As Integer?
    Public Property dscSalVar As String
    Public Property tpContr As Integer?
    Public Property dtTerm As Date?
    Public Property clauAssec As String
    Public Property objDet As String
    Public Property tpInsc_localTrabGeral As Integer?
    Public Property nrInsc_localTrabGeral As String
    Public Property descComp As String
    ''' <summary>
    ''' Same address layout as the _brasil group, kept distinct only by suffix.
    ''' </summary>
    Public Property tpLograd_LocalTempDom As String
    Public Property dscLograd_LocalTempDom As String
    Public Property nrLograd_LocalTempDom As String
    Public Property complemento_LocalTempDom As String
    Public Property bairro_LocalTempDom As String
    Public Property cep_LocalTempDom As String
    Public Property codMunic_LocalTempDom As Integer?
    Public Property uf_LocalTempDom As String
    Public Property qtdHrsSem As Integer?
    Public Property tpJornada As Integer?
    Public Property tmpParc As Integer?
    Public Property horNoturno As String
    Public Property dscJorn As String
    Public Property nrProcJud As String
    Public Property listaObservacoes As List(Of S2200Observacoes)
    Public Property listaTreiCap As List(Of S2200TreiCap)
    ''' <summary>
    ''' Each following suffix (_sucessaoVinc, _TransfDom, _mudancaCPF, _afastamento) flattens one
    ''' single group. Names such as matricAnt and dtTransf repeat and differ only by that suffix.
    ''' </summary>
    Public Property tpInsc_sucessaoVinc As Integer?
    Public Property nrInsc_sucessaoVinc As String
    Public Property matricAnt_sucessaoVinc As String
    Public Property dtTransf_sucessaoVinc As Date?
    Public Property observacao_sucessaoVinc As String
    Public Property cpfSubstituido_TransfDom As String
    Public Property matricAnt_TransfDom As String
    Public Property dtTransf_TransfDom As Date?
    Public Property cpfAnt_mudancaCPF As String
    Public Property matricAnt_mudancaCPF As String
    Public Property dtAltCPF_mudancaCPF As Date?
    Public Property observacao_mudancaCPF As String
    Public Property dtIniAfast_afastamento As Date?
    Public Property codMotAfast_afastamento As String
    Public Property dtDeslig As Date?
    Public Property dtIniCessao As Date?


    Public Property IdESocial As String
    Public Property Protocolo As String
    ''' <summary>
    ''' This is non-nullable, so it reads False before any result is assigned, unlike the nullable
    ''' excluido below.
    ''' </summary>
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property idTipoRetorno As Integer?
    Public Property numeroRecibo As String

    Public Property IDOperacao As Integer?
    Public Property dataHora As Date?
    Public Property Usuario As String
    Public Property Maquina As String
    ''' <summary>
    ''' Boolean? gives three states: Nothing when never set, True or False once assigned.
    ''' </summary>
    Public Property excluido As Boolean?

    ''' <summary>
    ''' Kept as a String, so the version text is stored exactly as assigned.
    ''' </summary>
    Public Property versaoEsocial As String
End Class
