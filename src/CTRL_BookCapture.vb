' Declares the controls and working state of a DevExpress user control for capturing documents of
' a book: a detail grid, a summary grid, ribbon page groups with their buttons, and a layout
' control for header fields, plus identifiers for book, template, document number, filter and
' session. The constructor builds the visual tree through InitializeComponent. Dispose releases
' the component container before handing over to the base control.
Option Explicit On
Option Strict On
Option Infer Off

Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports DevExpress.XtraLayout

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class CTRL_BookCapture
    Inherits DevExpress.XtraEditors.XtraUserControl

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Declared WithEvents, so methods with a Handles clause on this field attach to whatever grid
    ''' instance the field currently holds, and reassigning it moves those handlers to the new
    ''' instance.
    ''' </summary>
    Friend WithEvents dgvSummatories As System.Windows.Forms.DataGridView
    Friend WithEvents LargeImageCollection As DevExpress.Utils.ImageCollection
    Friend WithEvents PanelControl1 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents lblDocumentInformation As Label
    Friend WithEvents picEdit As PictureBox
    Friend WithEvents lblNumDoc As Label
    Friend WithEvents NewDocumentBarButtonItem As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' Unlike the other designer fields, this ribbon page is Public, so code outside the assembly
    ''' can reach it directly.
    ''' </summary>
    Public WithEvents EbookCapturaRibbonPage As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents ABCRibbonPageGroup As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents AdvancedSearchBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ImportDocumentBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ExportDetailToExcelBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents OtherOptionsRibbonPageGroup As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents ImportDetailFromExcelBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents NotesBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents ReportsBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents OptionalProcessBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents TaskListsBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents FormulationsBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents KeyHelpBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RepositoryItemProgressBar2 As DevExpress.XtraEditors.Repository.RepositoryItemProgressBar
    Friend WithEvents NavigateRowsBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents WorkAreaXtraScrollableControl As DevExpress.XtraEditors.XtraScrollableControl
    Friend WithEvents ExportDocumentBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents SignDocBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents GeneralLayoutControl As DevExpress.XtraLayout.LayoutControl
    Friend WithEvents GeneralLayoutControlGroup As DevExpress.XtraLayout.LayoutControlGroup
    ''' <summary>
    ''' Typed as the custom grid class rather than a plain DataGridView, so members that class adds
    ''' are available through this field without casting.
    ''' </summary>
    Friend WithEvents dgvDetail As CLS_EBOOKCAPTURA_DATAGRIDVIEW

#Region "Declarations"
    Private bStart As Boolean = True
    Private bEnableEvents As Boolean = True
    Protected m_objBook As CLS_BookInfo
    Protected m_Template As BusinessLayer.CLS_Template
    Protected FieldsDET As BusinessLayer.CLS_Template_Field_Collection
    Protected frmNotes As Forms.xEBN180021
    Protected frmAdvancedSearch As Forms.xEBC140015
    Public tbcEncabezado As DevExpress.XtraTab.XtraTabControl
    Protected tbpPrincipal As DevExpress.XtraTab.XtraTabPage
    Protected objCRM As BusinessLayer.CLS_CRM
    Protected PredefinedFilter As String = ""
    Protected Const ModuleName As String = "BOOK."
    Protected BookSpecialEvents As List(Of BookSpecialEventInfo)
    Protected TempDetailFileName As String = ""
    Protected XtraMinetraToolBar1 As XtraMinetraToolBar
    Protected BitacoraBAL As LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer.CLS_Bitacora

#End Region

#Region "New ENC"
    Private m_HeaderControlGroups As List(Of DevExpress.XtraLayout.LayoutControlGroup)
    Private m_DetailsControlGroup As LayoutControlGroup
    ''' <summary>
    ''' The only field here created by its initializer. VB runs field initializers before the
    ''' constructor body, so this object already exists when InitializeComponent runs, while the
    ''' other reference fields stay Nothing until assigned.
    ''' </summary>
    Dim HeaderControls As New CLS_Book_Document.FakePanel
    Private TabbedPagesGroups As TabbedControlGroup
#End Region

    ''' <summary>
    ''' These identifiers default to zero and the references to Nothing. A zero value is
    ''' indistinguishable from "not yet set" unless other code checks separately.
    ''' </summary>
    Private m_BookId As Int32
    Private m_TemplateId As Integer
    Private m_num_doc As Integer
    Private m_BookParent As Integer
    ''' <summary>
    ''' Setting False explicitly matches the Boolean default and changes nothing at runtime.
    ''' </summary>
    Private m_OneDocument As Boolean = False
    Private m_argsDocument As String = ""
    Private m_FilterId As Integer
    Private m_FilterParams As ArrayList
    Private m_grupoId As Integer
    Private m_ParameterValues As Hashtable
    Private m_SessionId As Integer
    Private m_HeaderFields As BusinessLayer.CLS_Template_Field_Collection
    Protected m_objDocumentUI As CLS_Book_Document
    Protected m_BookDoc As BusinessLayer.CLS_Book_Document

#Region "Propiedades"

    ''' <summary>
    ''' Backs the [ReadOnly] property. It is False until a caller sets it.
    ''' </summary>
    Private _ReadOnly As Boolean

    Private _SavedDocumentNumber As Integer

    Private _FormNameBarStaticItem As DevExpress.XtraBars.BarStaticItem

    Private _ProgramMessageBarStaticItem As DevExpress.XtraBars.BarStaticItem

    Private _ProgressBarEditItem As DevExpress.XtraBars.BarEditItem

    Private _ExitBarButtonItem As DevExpress.XtraBars.BarButtonItem

    Private _RepositoryItemProgressBar1 As DevExpress.XtraEditors.Repository.RepositoryItemProgressBar

    Private _FormParent As Form

    Private _UrlDocumentation As String

    Private m_SavedDocument As Boolean

#End Region

    ''' <summary>
    ''' The child controls declared above are Nothing until InitializeComponent runs, so this call
    ''' must come before anything touches them.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Descartar reemplazos de UserControl para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Managed resources are released only when disposing is True, meaning the call came from
        ' Dispose rather than the finalizer. The null check covers a control whose container was
        ' never created.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' Runs in both cases, even when disposing is False, so the base control always gets to
        ' release its own handle and resources.
        MyBase.Dispose(disposing)
    End Sub

End Class
