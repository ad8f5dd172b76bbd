' Holds the constructor, disposal logic and shared per-instance state of the partial form class
' PrincipalForm. That state is one list per mapping type, lists for events, grid rows and error
' descriptions, and DevExpress repository editor items. The editor items are declared WithEvents
' so that methods in the partial class can attach handlers with Handles clauses. Nothing here
' fills any list, so each one starts empty rather than Nothing.
Imports System.Deployment
Imports System.Deployment.Application
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraBars
Imports System.Data.SqlClient

Partial Public Class PrincipalForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' VB runs the field initializers below before this body, so the lists and repository items
    ''' already exist when InitializeComponent creates the designer controls.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base Form disposal run even if releasing the component
        ' container throws.
        Try
            ' The components container is released only on an explicit Dispose call; when
            ' disposing is False, managed objects are left untouched.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Exigido pelo Windows Form Designer

    Dim tipoEventoList As New List(Of String)
    ''' <summary>
    ''' These lists are created once per form instance and keep their contents for the lifetime of
    ''' the form.
    ''' </summary>
    Dim eventoList As New List(Of Evento)
    Dim eventoListGrid As New List(Of SituacaoGrid)
    Dim eventoSelecionado As String = ""


    'Controla Click Única vez no menu de pasta 
    Dim controlaClick As Integer = 0

    ''' <summary>
    ''' WithEvents lets other parts of this partial class handle events of these editors with
    ''' Handles clauses instead of AddHandler.
    ''' </summary>
    Public WithEvents repositoryItemCheckEdit As New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Public WithEvents repositorio As New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
    Public WithEvents repositorioEnviados As New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit

    'Tabela 2298
    Public WithEvents repositoryItemCheckEdit2 As New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Public WithEvents repositorio2 As New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
    Public WithEvents repositorioEnviados2 As New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
    ''' <summary>
    ''' This group has a third button editor, which the first group does not.
    ''' </summary>
    Public WithEvents repositorioEnviados3 As New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit

    ''' <summary>
    ''' Each mapping type gets its own typed list, created empty along with the form and visible to
    ''' every member of the partial class.
    ''' </summary>
    Dim s1000List As New List(Of S1000Mapping)
    Dim s1005List As New List(Of S1005Mapping)
    Dim s1010List As New List(Of S1010Mapping)
    Dim s1020List As New List(Of S1020Mapping)
    Dim s1070List As New List(Of S1070Mapping)

    Dim s2190List As New List(Of S2190Mapping)
    Dim s2200List As New List(Of S2200Mapping)
    Dim s2205List As New List(Of S2205Mapping)
    Dim s2206List As New List(Of S2206Mapping)
    Dim s2210List As New List(Of S2210Mapping)
    Dim s2220List As New List(Of S2220Mapping)
    Dim s2221List As New List(Of S2221Mapping)
    Dim s2230List As New List(Of S2230Mapping)
    Dim s2231List As New List(Of S2231Mapping)
    Dim s2240List As New List(Of S2240Mapping)
    Dim s2245List As New List(Of S2245Mapping)
    Dim s2250List As New List(Of S2250Mapping)
    Dim s2260List As New List(Of S2260Mapping)
    Dim s2298List As New List(Of S2298Mapping)
    Dim s2299List As New List(Of S2299Mapping)
    Dim s2300List As New List(Of S2300Mapping)
    Dim s2306List As New List(Of S2306Mapping)
    Dim S2399List As New List(Of S2399Mapping)

    Dim s2400List As New List(Of S2400Mapping)
    Dim s2405List As New List(Of S2405Mapping)
    Dim s2410List As New List(Of S2410Mapping)
    Dim s2416List As New List(Of S2416Mapping)
    Dim s2418List As New List(Of S2418Mapping)
    Dim s2420List As New List(Of S2420Mapping)
    Dim s3000List As New List(Of S3000Mapping)

    Dim s5001List As New List(Of S5001Mapping)
    Dim s5002List As New List(Of S5002Mapping)
    Dim s5003List As New List(Of S5003Mapping)
    Dim s5011List As New List(Of S5011Mapping)
    Dim s5012List As New List(Of S5012Mapping)
    Dim s5013List As New List(Of S5013Mapping)

    Dim s1200List As New List(Of S1200Mapping)
    Dim s1202List As New List(Of S1202Mapping)
    Dim s1207List As New List(Of S1207Mapping)
    Dim s1210List As New List(Of S1210Mapping)
    Dim s1250List As New List(Of S1250Mapping)
    Dim s1260List As New List(Of S1260Mapping)
    Dim s1270List As New List(Of S1270Mapping)
    Dim s1280List As New List(Of S1280Mapping)
    Dim s1295List As New List(Of S1295Mapping)
    Dim s1298List As New List(Of S1298Mapping)
    Dim s1299List As New List(Of S1299Mapping)
    Dim s1300List As New List(Of S1300Mapping)

    ''' <summary>
    ''' Starts empty for each form instance.
    ''' </summary>
    Dim listaDescricaoErrosRelatorio As New List(Of RelatorioErroDescricao)

End Class
