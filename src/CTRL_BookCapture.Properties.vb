' Holds the settings a host assigns to the book-capture control and the bar items it may share,
' and runs the control's setup once when LoadData is called. Most properties just read or write a
' backing field. Many are write-only, so the host supplies values that the setup steps read later.
' LoadData forwards to the activation routine. That routine fills in any missing bar items, builds
' its helper objects and runs the load steps in a fixed order. The flags bStart and bEnableEvents
' make that work happen only once and keep events off while it runs.
Imports DevExpress.XtraLayout

Partial Public Class CTRL_BookCapture
    Inherits DevExpress.XtraEditors.XtraUserControl

    ''' <summary>
    ''' These are public WithEvents fields, so the host can reach the document-number box and the
    ''' save and delete buttons directly and handle their events.
    ''' </summary>
    Public WithEvents txtNumDoc As System.Windows.Forms.TextBox
    Public WithEvents SaveBarButtonItem As DevExpress.XtraBars.BarButtonItem
    Public WithEvents DeleteDocumentBarButtonItem As DevExpress.XtraBars.BarButtonItem

#Region "Propiedades Bindeables"

    Public Property BookId() As Integer
        Get
            Return m_BookId
        End Get
        Set(ByVal Value As Integer)
            m_BookId = Value
        End Set
    End Property
    ''' <summary>
    ''' This property is write-only, so the host can set the template id but cannot read it back
    ''' through it; the same holds for the other write-only setters below.
    ''' </summary>
    Public WriteOnly Property TemplateId() As Integer
        Set(ByVal Value As Integer)
            m_TemplateId = Value
        End Set
    End Property
    ''' <summary>
    ''' DocumentNumber writes m_num_doc. It is a different value from SavedDocumentNumber, which is
    ''' read-write and has its own field.
    ''' </summary>
    Public WriteOnly Property DocumentNumber() As Integer
        Set(ByVal Value As Integer)
            m_num_doc = Value
        End Set
    End Property
    Public WriteOnly Property BookParent() As Integer
        Set(ByVal Value As Integer)
            m_BookParent = Value
        End Set
    End Property
    Public WriteOnly Property OnlyOneDocument() As Boolean
        Set(ByVal Value As Boolean)
            m_OneDocument = Value
        End Set
    End Property
    Public WriteOnly Property InitArgumentsString() As String
        Set(ByVal Value As String)
            m_argsDocument = Value
        End Set
    End Property
    ''' <summary>
    ''' The getter creates an empty Hashtable on the first read when none has been set, so callers
    ''' can add entries without a null check. Assigning Nothing clears it, and the next read creates
    ''' a fresh empty table.
    ''' </summary>
    Public Property ParameterValues() As Hashtable
        Get
            If m_ParameterValues Is Nothing Then
                m_ParameterValues = New Hashtable
            End If
            Return m_ParameterValues
        End Get
        Set(ByVal Value As Hashtable)
            m_ParameterValues = Value
        End Set
    End Property
    Public WriteOnly Property FilterId() As Integer
        Set(ByVal Value As Integer)
            m_FilterId = Value
        End Set
    End Property
    Public WriteOnly Property FilterParams() As ArrayList
        Set(ByVal Value As ArrayList)
            m_FilterParams = Value
        End Set
    End Property
    Public Property SessionId() As Integer
        Get
            Return m_SessionId
        End Get
        Set(ByVal Value As Integer)
            m_SessionId = Value
        End Set
    End Property
    Public Property HeaderFields() As CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection
        Get
            Return m_HeaderFields
        End Get
        Set(ByVal Value As CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection)
            m_HeaderFields = Value
        End Set
    End Property
    Public Property objDocumentUI() As CLS_Book_Document
        Get
            Return m_objDocumentUI
        End Get
        Set(ByVal Value As CLS_Book_Document)
            m_objDocumentUI = Value
        End Set
    End Property

    Public Property BookDataset() As CoreFoundation.eBook.BusinessLayer.CLS_Book_Document
        Get
            Return m_BookDoc
        End Get
        Set(ByVal Value As CoreFoundation.eBook.BusinessLayer.CLS_Book_Document)
            m_BookDoc = Value
        End Set
    End Property

    ''' <summary>
    ''' The brackets let the property use the reserved word ReadOnly as its name.
    ''' </summary>
    Public Property [ReadOnly]() As Boolean
        Get
            Return _ReadOnly
        End Get
        Set(ByVal Value As Boolean)
            _ReadOnly = Value
        End Set
    End Property

    Public Property SavedDocumentNumber() As Integer
        Get
            Return _SavedDocumentNumber
        End Get
        Set(ByVal Value As Integer)
            _SavedDocumentNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' The host may pass in its own bar items. Any that are still Nothing when setup runs get a new
    ''' standalone instance, so setup can set captions and visibility without null checks.
    ''' </summary>
    Public Property FormNameBarStaticItem() As DevExpress.XtraBars.BarStaticItem
        Get
            Return _FormNameBarStaticItem
        End Get
        Set(ByVal Value As DevExpress.XtraBars.BarStaticItem)
            _FormNameBarStaticItem = Value
        End Set
    End Property

    Public Property ProgramMessageBarStaticItem() As DevExpress.XtraBars.BarStaticItem
        Get
            Return _ProgramMessageBarStaticItem
        End Get
        Set(ByVal Value As DevExpress.XtraBars.BarStaticItem)
            _ProgramMessageBarStaticItem = Value
        End Set
    End Property

    Public Property ProgressBarEditItem() As DevExpress.XtraBars.BarEditItem
        Get
            Return _ProgressBarEditItem
        End Get
        Set(ByVal Value As DevExpress.XtraBars.BarEditItem)
            _ProgressBarEditItem = Value
        End Set
    End Property

    Public Property ExitBarButtonItem() As DevExpress.XtraBars.BarButtonItem
        Get
            Return _ExitBarButtonItem
        End Get
        Set(ByVal Value As DevExpress.XtraBars.BarButtonItem)
            _ExitBarButtonItem = Value
        End Set
    End Property

    Public Property RepositoryItemProgressBar1() As DevExpress.XtraEditors.Repository.RepositoryItemProgressBar
        Get
            Return _RepositoryItemProgressBar1
        End Get
        Set(ByVal Value As DevExpress.XtraEditors.Repository.RepositoryItemProgressBar)
            _RepositoryItemProgressBar1 = Value
        End Set
    End Property

    Public Property FormParent() As System.Windows.Forms.Form
        Get
            Return _FormParent
        End Get
        Set(ByVal Value As System.Windows.Forms.Form)
            _FormParent = Value
        End Set
    End Property

    Public Property UrlDocumentation() As String
        Get
            Return _UrlDocumentation
        End Get
        Set(ByVal Value As String)
            _UrlDocumentation = Value
        End Set
    End Property

    ''' <summary>
    ''' These return the stored list and group themselves, not copies. A host that changes the list
    ''' is changing the control's own list.
    ''' </summary>
    Public ReadOnly Property HeaderControlGroups() As List(Of LayoutControlGroup)
        Get
            Return Me.m_HeaderControlGroups
        End Get
    End Property

    Public ReadOnly Property DetailsControlGroup() As LayoutControlGroup
        Get
            Return Me.m_DetailsControlGroup
        End Get
    End Property

    Public ReadOnly Property SavedDocument() As Boolean
        Get
            Return Me.m_SavedDocument
        End Get
    End Property

#End Region

#Region "Eventos Generales"
    ''' <summary>
    ''' LoadData passes Nothing for sender and event arguments, and the routine uses neither.
    ''' </summary>
    Public Sub LoadData()
        Me.EC110013_Activated(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' This routine has no Handles clause, so in this code it is reached only through LoadData.
    ''' </summary>
    Private Sub EC110013_Activated(ByVal sender As Object, ByVal e As System.EventArgs)
        'Se ejecuta solo la primera vez
        If bStart Then
            bStart = False
            ' If events are disabled at this moment, the setup body does not run on this call.
            If bEnableEvents Then
                Try
                    ' bEnableEvents stays False for the whole load and is set back in Finally. It
                    ' is restored whether or not a step throws.
                    bEnableEvents = False
                    Me.Cursor = Cursors.WaitCursor
                    'Habilitar a estas propiedades su debido contenedor
                    If FormNameBarStaticItem Is Nothing Then
                        FormNameBarStaticItem = New DevExpress.XtraBars.BarStaticItem()
                    End If
                    If ProgramMessageBarStaticItem Is Nothing Then
                        ProgramMessageBarStaticItem = New DevExpress.XtraBars.BarStaticItem()
                    End If
                    If ProgressBarEditItem Is Nothing Then
                        ProgressBarEditItem = New DevExpress.XtraBars.BarEditItem()
                    End If
                    If ExitBarButtonItem Is Nothing Then
                        ExitBarButtonItem = New DevExpress.XtraBars.BarButtonItem()
                    End If
                    If RepositoryItemProgressBar1 Is Nothing Then
                        RepositoryItemProgressBar1 = New DevExpress.XtraEditors.Repository.RepositoryItemProgressBar()
                    End If
                    ' The caption takes the control's Name, not any title text.
                    FormNameBarStaticItem.Caption = Me.Name
                    XtraMinetraToolBar1 = New XtraMinetraToolBar()
                    BitacoraBAL = New CoreFoundation.Estuder.BusinessLayer.CLS_Bitacora
                    ' These steps run strictly in sequence. An exception stops at the step that
                    ' threw, skips every later step and shows its message with the prefix
                    ' "EC110013_Activated:".
                    LoadSessionVariables()
                    LoadBookConfig()
                    getTableSchema()
                    createTableStyle()
                    LoadDocumentUI()
                    LoadControls()
                    GeneralLayoutControl.Refresh()
                    LoadFilter()
                    LoadBookSpecialEvents()
                    InitDocument()

                    ' Focus is requested only when the box is enabled. A disabled box, for example
                    ' after setup turned it off, is left alone.
                    If Me.txtNumDoc.Enabled Then Me.txtNumDoc.Focus()

                Catch ex As Exception
                    MessageBox.Show(String.Format("EC110013_Activated: {0}", ex.Message))
                Finally
                    ' Finally clears the status message, hides the progress bar and restores the
                    ' default cursor after both success and failure. These calls rely on the bar
                    ' items created at the start of setup.
                    ProgramMessageBarStaticItem.Caption = ""
                    ProgressBarEditItem.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                    Me.Cursor = Cursors.Default
                    bEnableEvents = True
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' The closing handler has an empty body, so closing does no cleanup here.
    ''' </summary>
    Private Sub EC110013_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs)
    End Sub

#End Region

End Class
