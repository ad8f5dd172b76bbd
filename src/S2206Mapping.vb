''' <summary>
''' Holds one record's values as a plain mutable object with auto-implemented properties and no
''' methods, validation or behaviour of its own, so callers set and read the fields in any order.
''' Every Nullable(Of ...) property starts as Nothing, which lets an unset value be told apart from
''' a real 0, False or date. String properties also start as Nothing rather than empty text. The two
''' List properties are not created by the class.
''' </summary>
Public Class S2206Mapping
    Public Property IDTrabalhador As Nullable(Of Integer)
    Public Property nmTrab As String
    Public Property indRetif As Nullable(Of Integer)
    Public Property nrRecibo As String
    Public Property tpAmb As Nullable(Of Integer)
    Public Property procEmi As Nullable(Of Integer)
    Public Property verProc As String
    Public Property tpInsc As Nullable(Of Integer)
    Public Property nrInsc As String
    Public Property Cpf As String
    Public Property matricula As String
    Public Property dtAlteracao As Nullable(Of DateTime)
    Public Property dtEf As Nullable(Of DateTime)
    Public Property dscAlt As String
    Public Property tpRegPrev As Nullable(Of Integer)
    Public Property tpRegTrab As Nullable(Of Integer)
    Public Property tpProv As Nullable(Of Integer)
    Public Property dtExercicio As Nullable(Of DateTime)
    Public Property tpRegJor As Nullable(Of Integer)
    Public Property natAtividade As Nullable(Of Integer)
    ''' <summary>
    ''' Unlike the DateTime-typed dt* properties around it, dtBase holds an Integer, so whatever
    ''' fills it must supply a whole number rather than a date.
    ''' </summary>
    Public Property dtBase As Nullable(Of Integer)
    Public Property cnpjSindCategProf As String
    Public Property justProrr As String
    Public Property tpInsc_aprend As Nullable(Of Integer)
    Public Property nrInsc_aprend As String
    Public Property tpPlanRp As Nullable(Of Integer)
    Public Property indTetoRGPS As String
    Public Property indAbonoPerm As String
    Public Property nmCargo As String
    Public Property CBOCargo As String
    Public Property nmFuncao As String
    Public Property CBOFuncao As String
    Public Property acumCargo As String
    Public Property codCateg As Nullable(Of Integer)
    ''' <summary>
    ''' Decimal keeps vrSalFx and qtdHrsSem exact in base ten, so a value such as 1234.56 is stored
    ''' without binary rounding; Nothing still means no value was given.
    ''' </summary>
    Public Property vrSalFx As Nullable(Of Decimal)
    Public Property undSalFixo As Nullable(Of Integer)
    Public Property dscSalVar As String
    Public Property tpContr As Nullable(Of Integer)
    Public Property dtTerm As Nullable(Of DateTime)
    Public Property objDet As String
    Public Property hipLeg As Nullable(Of Integer)
    Public Property tpInsc_localTrabGeral As Nullable(Of Integer)
    Public Property nrInsc_localTrabGeral As String
    Public Property descComp_localTabGeral As String
    Public Property tpLograd_LocalTempDom As String
    Public Property dscLograd_LocalTempDom As String
    Public Property nrLograd_LocalTempDom As String
    Public Property complemento_LocalTempDom As String
    Public Property bairro_LocalTempDom As String
    Public Property cep_LocalTempDom As String
    Public Property codMunic_LocalTempDom As Nullable(Of Integer)
    Public Property uf_LocalTempDom As String
    Public Property qtdHrsSem As Nullable(Of Decimal)
    Public Property tpJornada As Nullable(Of Integer)
    Public Property tmpParc As Nullable(Of Integer)
    Public Property dscTpJorn As String
    Public Property horNoturno As String
    Public Property dscJorn As String
    Public Property nrProcJud As String
    Public Property cnpjSindTrab As String
    ''' <summary>
    ''' Both lists stay Nothing until a caller assigns a new List, so adding to or looping over them
    ''' first throws a NullReferenceException.
    ''' </summary>
    Public Property listaObservacoes As List(Of S2206Observacoes)
    Public Property listaTreiCap As List(Of S2206TreiCap)
    Public Property IdESocial As String
    Public Property Protocolo As String
    ''' <summary>
    ''' retornoProcessamento is a plain Boolean, so it reads False until set and cannot show "not
    ''' yet known", unlike the nullable excluido below.
    ''' </summary>
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property SituacaoEnvio As String
    Public Property IDTipoRetorno As Nullable(Of Integer)
    Public Property IDOperacao As Nullable(Of Integer)
    Public Property numeroRecibo As String
    Public Property usuario As String
    Public Property maquina As String
    ''' <summary>
    ''' Being Nullable(Of Boolean), excluido has three states: True, False and Nothing for never
    ''' set.
    ''' </summary>
    Public Property excluido As Nullable(Of Boolean)
    Public Property dataHora As Nullable(Of DateTime)
    Public Property versaoEsocial As String
End Class
