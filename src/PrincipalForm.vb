' Declares a designer-marked part of the main form: Windows Forms and DevExpress controls declared
' Friend WithEvents, so handlers anywhere in the partial class can attach through Handles clauses,
' plus private fields that the form's methods share as state.
Imports System.Data.SqlClient
Imports BraleLio.Conversores
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraEditors.Repository
Imports BraleLio.Repositorio
Imports DevExpress.XtraEditors
Imports DevExpress.Utils
Imports System.Net.Mail
Imports BraleLio.Persistence.Tables.Principal
Imports BraleLio.Persistence.Tables
Imports BraleLio.Interfaces
Imports System.Xml.Serialization
Imports Stimulsoft.Report
Imports BraleLio.Windows
Imports BraleLio.Windows.Accordion

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class PrincipalForm
    Inherits System.Windows.Forms.Form

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents selecionarCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents mostarDiferencasCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents AuliaresSimpleButton As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents enviarCargaInicialSimpleButton As DevExpress.XtraEditors.SimpleButton
    ''' <summary>
    ''' Two separate SaveFileDialog fields let each export keep its own filter and last path.
    ''' </summary>
    Friend WithEvents errosXmlSaveFileDialog As System.Windows.Forms.SaveFileDialog
    Friend WithEvents exportarErrosSimpleButton As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents exportaRejeitadosSaveFileDialog As System.Windows.Forms.SaveFileDialog
    Friend WithEvents s8299Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Friend WithEvents relacaoErroLabel As System.Windows.Forms.Label
    Friend WithEvents relacaoErroRichTextBox As System.Windows.Forms.RichTextBox

    ''' <summary>
    ''' mouseClicked starts False and clickedAt starts at Point (0,0) until code assigns them.
    ''' </summary>
    Private mouseClicked As Boolean
    Private clickedAt As System.Drawing.Point
    ''' <summary>
    ''' These arrays stay Nothing until assigned, so they must be filled before any indexing or loop
    ''' over them.
    ''' </summary>
    Private separatorLabels As DevExpress.XtraEditors.LabelControl()
    Private eventoLabels As DevExpress.XtraEditors.LabelControl()
    Private eventoElements As DevExpress.XtraBars.Navigation.AccordionControlElement()
    Private grupo As EnumHelper.Grupo
    ''' <summary>
    ''' The String fields below start as Nothing, not an empty string.
    ''' </summary>
    Private NomeEventoSelecionado As String
    Private novoGrupo As String
    Private retornaNumeroReciboS3000 As String
    Private retornaTabelaS3000 As String

End Class
