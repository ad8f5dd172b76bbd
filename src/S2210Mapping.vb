''' <summary>
''' Holds the values of one record as plain read/write properties with no logic or validation:
''' worker, accident, location, injury and issuer fields in the first group, and processing-return
''' and audit fields (protocol, return flag and message, receipt number, operation, timestamp, user,
''' machine, excluded flag, version) in the second. Most numeric, date and flag fields are Nullable
''' so an absent value stays Nothing instead of becoming zero. retornoProcessamento is a plain
''' Boolean that defaults to False, and times such as hrAcid are kept as strings.
''' </summary>
Public Class S2210Mapping
    'Mapeamento Pai
    Public Property IDTrabalhador As Nullable(Of Integer)
    Public Property IDAcidente As Nullable(Of Integer)
    Public Property nome As String
    Public Property indRetif As Nullable(Of Integer)
    Public Property nrRecibo As String
    Public Property tpAmb As Nullable(Of Integer)
    Public Property procEmi As Nullable(Of Integer)
    Public Property verProc As String

    Public Property tpInsc As Nullable(Of Integer)
    Public Property nrInsc As String
    Public Property cpf As String
    Public Property matricula As String

    Public Property codCateg As Nullable(Of Integer)
    Public Property dtAcid As Nullable(Of Date)
    Public Property tpAcid As Nullable(Of Integer)
    Public Property hrAcid As String
    Public Property hrsTrabAntesAcid As String
    Public Property tpCat As Nullable(Of Integer)
    Public Property indCatObito As String
    Public Property dtObito As Nullable(Of Date)
    Public Property indComunPolicia As String
    Public Property codSitGeradora As Nullable(Of Integer)
    Public Property iniciatCAT As Nullable(Of Integer)
    Public Property obsCAT As String
    Public Property ultDiaTrab As Nullable(Of Date)
    Public Property houveAfast As String

    Public Property tpLocal As Nullable(Of Integer)
    Public Property dscLocal As String

    Public Property tpLograd As String
    Public Property dscLograd As String
    Public Property nrLograd As String
    Public Property complemento As String
    Public Property bairro As String
    Public Property cep As String
    Public Property codMunic As Nullable(Of Integer)
    Public Property uf As String
    Public Property pais As String
    Public Property codPostal As String

    Public Property tpInsc_ideLocalAcid As Nullable(Of Integer)
    Public Property nrInsc_ideLocalAcid As String

    Public Property codParteAting As Nullable(Of Integer)
    Public Property lateralidade As Nullable(Of Integer)
    Public Property codAgntCausador As Nullable(Of Integer)
    Public Property dtAtendimento As Nullable(Of Date)
    Public Property hrAtendimento As String
    Public Property indInternacao As String
    Public Property durTrat As Nullable(Of Integer)
    Public Property indAfast As String
    Public Property dscLesao As Nullable(Of Integer)
    Public Property dscCompLesao As String
    Public Property diagProvavel As String
    Public Property codCID As String
    Public Property observacao As String
    Public Property nmEmit As String
    Public Property ideOC As Nullable(Of Integer)
    Public Property nrOC As String
    Public Property ufOC As String
    Public Property nrRecCatOrig As String


    'Mapeamento Filho
    Public Property IdESocial As String

    Public Property Protocolo As String
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property idTipoRetorno As Nullable(Of Integer)
    Public Property numeroRecibo As String
    Public Property IDOperacao As Nullable(Of Integer)

    Public Property dataHora As Nullable(Of Date)
    Public Property Usuario As String
    Public Property Maquina As String
    Public Property excluido As Nullable(Of Boolean)

    Public Property versaoEsocial As String

End Class
