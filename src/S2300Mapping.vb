''' <summary>
''' Holds one worker record as flat, auto-implemented properties and has no logic of its own. Nested
''' groups are flattened into single properties whose suffix or prefix names the group, and
''' dependents sit in a separate list. Value-type fields are Nullable, so an unset value stays
''' Nothing instead of becoming 0, False or the default date. The class does no validation, so
''' ranges, formats and which fields belong together are left to the code that fills and reads it.
''' </summary>
Public Class S2300Mapping

    ''' <summary>
    ''' Both IDs are nullable, and nothing here requires either one to be set or stops both from
    ''' being set.
    ''' </summary>
    Public Property IDTrabalhador As Integer?
    Public Property IDAutonomo As Integer?

    Public Property indRetif As Integer?
    Public Property nrRecibo As String
    Public Property tpAmb As Integer?
    Public Property procEmi As Integer?
    Public Property verProc As String

    ''' <summary>
    ''' This is the top-level inscription pair; the same names with a group prefix or suffix further
    ''' down are separate values and are never filled from these.
    ''' </summary>
    Public Property tpInsc As Integer?
    Public Property nrInsc As String

    Public Property Cpf As String
    ''' <summary>
    ''' The event's cpfTrab is held in Cpf; nothing fills this one, so S2306 matching on the pair
    ''' (Cpf, CPFTrab) compares Cpf alone.
    ''' </summary>
    Public Property CPFTrab As String
    Public Property nmTrab As String
    Public Property sexo As String
    Public Property racaCor As Integer?
    Public Property estCiv As Integer?
    Public Property grauInstr As String
    Public Property nmSoc As String

    Public Property dtNascto As Date?
    Public Property paisNascto As String
    Public Property paisNac As String

    Public Property tpLograd_brasil As String
    Public Property dscLograd_brasil As String
    Public Property nrLograd_brasil As String
    Public Property complemento_brasil As String
    Public Property bairro_brasil As String
    Public Property cep_brasil As String
    Public Property codMunic_brasil As Integer?
    Public Property uf_brasil As String

    Public Property tmpResid As Integer?
    Public Property condIng As Integer?

    Public Property defFisica As String
    Public Property defVisual As String
    Public Property defAuditiva As String
    Public Property defMental As String
    Public Property defIntelectual As String
    Public Property reabReadap As String
    Public Property observacao As String

    ''' <summary>
    ''' There is no initializer, so the list is Nothing until it is assigned, and code that iterates
    ''' it must check for that first.
    ''' </summary>
    Public Property listaDependente As List(Of S2300Dependente)

    Public Property fonePrinc As String
    Public Property emailPrinc As String

    Public Property cadIni As String
    Public Property matricula As String
    Public Property codCateg As Integer?
    Public Property dtInicio As Date?
    Public Property nrProcTrab As String
    Public Property natAtividade As Integer?
    Public Property nmCargo As String
    Public Property CBOCargo As String
    Public Property nmFuncao As String
    Public Property CBOFuncao As String
    ''' <summary>
    ''' Decimal keeps the amount exact in base 10, which Double would not, and Nothing marks an
    ''' absent salary as distinct from a salary of zero.
    ''' </summary>
    Public Property vrSalFx As Decimal?
    Public Property undSalFixo As Integer?
    Public Property dscSalVar As String
    Public Property dtOpcFGTS As Date?
    ''' <summary>
    ''' Each group's fields share a suffix; the same base names, such as tpRegTrab, repeat in the
    ''' other groups below, so the suffix is what tells them apart.
    ''' </summary>
    Public Property categOrig_infoDirigenteSindical As Integer?
    Public Property tpInsc_infoDirigenteSindical As Integer?
    Public Property nrInsc_infoDirigenteSindical As String
    Public Property dtAdmOrig_infoDirigenteSindical As Date?
    Public Property matricOrig_infoDirigenteSindical As String
    Public Property tpRegTrab_infoDirigenteSindical As Integer?
    Public Property tpRegPrev_infoDirigenteSindical As Integer?

    Public Property categOrig_infoTrabCedido As Integer?
    Public Property cnpjCednt_infoTrabCedido As String
    Public Property matricCed_infoTrabCedido As String
    Public Property dtAdmCed_infoTrabCedido As Date?
    Public Property tpRegTrab_infoTrabCedido As Integer?
    Public Property tpRegPrev_infoTrabCedido As Integer?

    Public Property categOrig_infoMandElet As Integer?
    Public Property cnpjOrig_infoMandElet As String
    Public Property matricOrig_infoMandElet As String
    Public Property dtExercOrig_infoMandElet As Date?
    Public Property indRemunCargo_infoMandElet As String
    Public Property tpRegTrab_infoMandElet As Integer?
    Public Property tpRegPrev_infoMandElet As Integer?

    Public Property natEstagio As String
    Public Property nivEstagio As Integer?
    Public Property areaAtuacao As String
    Public Property nrApol As String
    Public Property dtPrevTerm As Date?
    Public Property cnpjInstEnsino_instEnsino As String
    Public Property nmRazao_instEnsino As String
    Public Property dscLograd_instEnsino As String
    Public Property nrLograd_instEnsino As String
    Public Property bairro_instEnsino As String
    Public Property cep_instEnsino As String
    Public Property codMunic_instEnsino As Integer?
    Public Property uf_instEnsino As String
    Public Property cnpjAgntInteg_ageIntegracao As String
    Public Property cpfSupervisor As String

    ''' <summary>
    ''' This group is marked by a prefix rather than a suffix, so searching for group fields needs
    ''' both naming patterns.
    ''' </summary>
    Public Property localTrabGeral_tpInsc As Integer?
    Public Property localTrabGeral_nrInsc As String

    Public Property descComp As String

    ''' <summary>
    ''' These previous-CPF fields are independent of Cpf; setting Cpf leaves them unchanged.
    ''' </summary>
    Public Property cpfAnt As String
    Public Property matricAnt As String
    Public Property dtAltCPF As Date?
    Public Property observacao_mudancaCPF As String

    Public Property dtIniAfast As Date?
    Public Property codMotAfast As String
    Public Property dtTerm As Date?

    Public Property IdESocial As String
    Public Property Protocolo As String
    ''' <summary>
    ''' A plain Boolean defaults to False, so it cannot express "not yet known"; excluido below is
    ''' Boolean? and starts as Nothing.
    ''' </summary>
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property SituacaoEnvio As String

    Public Property IDOperacao As Integer?
    Public Property IDTipoRetorno As Integer?
    ''' <summary>
    ''' numeroRecibo and nrRecibo are separate properties, and the class never copies one into the
    ''' other.
    ''' </summary>
    Public Property numeroRecibo As String

    Public Property dataHora As Date?
    Public Property excluido As Boolean?
    Public Property usuario As String
    Public Property maquina As String
    Public Property versaoEsocial As String
End Class
