''' <summary>
''' Holds the values of one S1000 record as plain auto-implemented properties with no logic of their
''' own: identification and classification fields, contact data, several optional groups and the
''' status fields that follow them. Value-type fields are Nullable, so an unset one stays Nothing
''' rather than zero, and string fields also start as Nothing.
''' </summary>
Public Class S1000Mapping
    Public Property CNPJ As String
    Public Property tpAmb As Nullable(Of Integer)
    Public Property verProc As String
    ''' <summary>
    ''' The validity bounds are held as text, unlike the Date-typed fields further down, so whoever
    ''' fills them decides the format.
    ''' </summary>
    Public Property IniValid As String
    Public Property fimValid As String
    Public Property classTrib As String
    Public Property natJurid As String
    Public Property indCoop As String
    Public Property indConstr As String
    Public Property indDesFolha As String
    Public Property indOpcCP As Nullable(Of Integer)
    Public Property indPorte As String
    Public Property indOptRegEletron As Nullable(Of Integer)
    Public Property indEntEd As String
    Public Property indEtt As String
    Public Property nrRegEtt As String
    Public Property nmCtt As String
    Public Property cpfCtt As String
    Public Property foneFixo As String
    Public Property foneCel As String
    Public Property email As String
    Public Property nrSiafi As String

    Public Property ideEFR As String
    Public Property cnpjEFR As String

    Public Property dtTrans11096 As Nullable(Of Date)

    Public Property ideMinLei As String
    Public Property nrCertif As String
    Public Property dtEmisCertif As Nullable(Of Date)
    Public Property dtVencCertif As Nullable(Of Date)
    Public Property nrProtRenov As String
    Public Property dtProtRenov As Nullable(Of Date)
    Public Property dtDou As Nullable(Of Date)
    Public Property pagDou As Nullable(Of Integer)

    Public Property indAcordoIsenMulta As Nullable(Of Integer)

    Public Property nmEnte As String
    Public Property uf As String
    Public Property codMunic As Nullable(Of Integer)
    Public Property indRPPS As String
    Public Property subteto As Nullable(Of Integer)
    ''' <summary>
    ''' vrSubteto is the only Decimal property, so it keeps exact decimal values rather than
    ''' floating point.
    ''' </summary>
    Public Property vrSubteto As Nullable(Of Decimal)

    Public Property indSitPJ As String
    Public Property idESocial As String
    Public Property Protocolo As String
    ''' <summary>
    ''' Unlike the Nullable fields around it, this Boolean cannot be Nothing, so it reads False
    ''' until it is assigned.
    ''' </summary>
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property SituacaoEnvio As String
    Public Property idTipoRetorno As Nullable(Of Integer)
    Public Property numeroRecibo As String
    Public Property IDOperacao As Nullable(Of Integer)
    Public Property dataHora As Nullable(Of Date)


    ''' <summary>
    ''' Usuario and Maquina have no default and stay Nothing until a caller sets them.
    ''' </summary>
    Public Property Usuario As String
    Public Property Maquina As String

    Public Property procEmi As Nullable(Of Integer)
    Public Property tpInsc As Nullable(Of Integer)
    Public Property nrInsc As String

End Class
