' Hosts a capture screen that joins one main record, the "general book", with extra pages taken
' from an integrator configuration, and saves them all in one transaction. LoadData reads the
' configuration first. It then builds the general book and the process buttons on background
' tasks, which report back as named steps through Callback_GralCallBack. When the general book
' arrives, the page tabs are added, and each page's editor is only built the first time its tab is
' shown. Save checks every page, stamps the parent key values into each loaded page, writes them
' in order, and commits or rolls back; on failure it also restores the table snapshots taken
' beforehand.
Imports DevExpress.XtraLayout
Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.InternalBooks
Imports DevExpress.Utils
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.PROCNASA.BackgroundTask
Imports LORVAVEX.PROCNASA.Controls
Imports LORVAVEX.MINETRA.WinForms.Common.Classes
Imports LORVAVEX.PROCNASA
Imports System.Data.SqlClient
Imports LORVAVEX.PROCNASA.Clases
Imports LORVAVEX.PROCNASA.Classes
Imports DevExpress.XtraEditors
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraBars.Docking
Namespace Controls


Public Class CTRL_IntegratorCapture

#Region "Declarations"

    ''' <summary>
    ''' Guard flag. A process button click sets it to False while it runs, and the loading steps
    ''' hold it at False between SHOWLOADING and HIDELOADING, so that clicks arriving meanwhile are
    ''' ignored.
    ''' </summary>
    Private bEnableEvents As Boolean = True
    Private Callback As CLS_BackgroundCallBack
    Private splash As CTRL_LoadingSplash

    Private IntegratorConfigBal As New CLS_IntegratorConfig_BAL
    Private IntegratorPageBAL As New CLS_IntegratorPage_BAL

    ''' <summary>
    ''' Configuration resolved by LoadIntegratorConfig. Its Pages drive the tabs, the relational key
    ''' lookups and the page editors, so nearly every method here needs it to be loaded first.
    ''' </summary>
    Private IntegradorConfigInfo As CLS_IntegratorConfig_Info

    ''' <summary>
    ''' Tabbed group inside the general book's layout that holds the details tab and one tab per
    ''' integrator page. AddTabbedPages creates it on first need.
    ''' </summary>
    Private TabbedPagesGroups As TabbedControlGroup

    Private BookBal As New CLS_Book
    Private BookInfo As CLS_BookInfo

    Private m_eMailList As List(Of String)

    ''' <summary>
    ''' One entry per configured page, in configuration order. Save, FormIsValid, TakeSnapshots and
    ''' the layout restore all walk this list.
    ''' </summary>
    Private PagesList As New List(Of IntegratorPage)

    ''' <summary>
    ''' Parent key values as they stood when the general book was first shown. Page filters and
    ''' report values are built from these, and SaveRelationalKeyValues compares them with the
    ''' current values to detect a changed key.
    ''' </summary>
    Private OriginalKeyValues As New List(Of ParentKeyFieldValue)

#End Region

#Region "Class"

    ''' <summary>
    ''' Tab page that also carries its page configuration and its lazily built editor. Editor stays
    ''' Nothing until the tab is first shown.
    ''' </summary>
    Public Class IntegratorPage
        Inherits LayoutControlGroup
        Public Sub New()
            MyBase.New
        End Sub

        Public Property IntegratorPageInfo As CLS_IntegratorPage_Info
        Public Property Editor As Control
        ''' <summary>
        ''' True while the editor is being built in the background, so a second Shown event does not
        ''' start another load.
        ''' </summary>
        Public Property LoadingEditor As Boolean
    End Class

    ''' <summary>
    ''' A parent header field name and its value, as read from the general book's first header row.
    ''' </summary>
    Public Class ParentKeyFieldValue
        Public Property FieldName As String
        Public Property FieldValue As Object
    End Class

#End Region

#Region "Properties"

    ''' <summary>
    ''' Either this or IntegratorKey must be set before LoadData. LoadIntegratorConfig then
    ''' overwrites both with the values from the loaded configuration.
    ''' </summary>
    Public Property IntegratorId As Integer
    Public Property IntegratorKey As String
    ''' <summary>
    ''' Document number that the general book opens. A value of zero or less also makes the
    ''' one-to-many pages load no rows.
    ''' </summary>
    Public Property SelectedId As Integer
    Public Property ParentRibbonControl As DevExpress.XtraBars.Ribbon.RibbonControl

    ''' <summary>
    ''' Obtiene el Id del View
    ''' </summary>
    Public ReadOnly Property ViewId As Integer
        Get
            Return m_ViewId
        End Get
    End Property
    ''' <summary>
    ''' Set by LoadIntegratorConfig to the book's template, or to the integrator's own view when
    ''' ViewKey resolves to a positive id.
    ''' </summary>
    Private m_ViewId As Integer
    ''' <summary>
    '''     Obtiene o establece el OptionKey
    ''' </summary>
    Public Property OptionKey As String
#End Region

#Region "Buttons"

    ''' <summary>
    ''' Elemento que contiene la información de la polítca de permisos
    ''' </summary>
    Friend Property Permissions As CLS_PERMISOS
    ''' <summary>
    ''' Created in LoadData. Its click event is routed to ProcessButtons_OnProcessButtonClick.
    ''' </summary>
    Private ProcessButtons As CLS_ProcessButtons
    Public Event OnSetProgramMessage(ByVal msg As String)

    ''' <summary>
    ''' Handles the Add and Edit buttons of a one-to-many tabular page. It finds the tabular control
    ''' that owns the button, then copies the current parent key values into every current row of
    ''' that page.
    ''' </summary>
    Private Sub OneToManyAdd_Click(sender As Object, e As EventArgs)
        Try
            ' The button's ToolStrip parent is walked upward until a TabularBookXtraUserControl is
            ' found; Nothing means the button was not inside one.
            Dim oCaller As TabularBookXtraUserControl = FindTabularBook(TryCast(sender, ToolStripButton).Owner.Parent)
            If oCaller IsNot Nothing Then
                For Each Page As IntegratorPage In PagesList
                    If Page.Editor IsNot Nothing AndAlso Page.Editor.Equals(oCaller) Then
                        ' Keys are read at click time, so a header key edited after the page
                        ' loaded is still applied to the rows.
                        Dim PrimaryKeys As List(Of ParentKeyFieldValue) = GetHeaderKeysValues()
                        SetRelationalKey(oCaller, Page.IntegratorPageInfo, PrimaryKeys)
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("OneToManyAdd_Click: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    Private Sub ProcessButtons_OnProcessButtonClick(e As CLS_ButtonInfo)
        ' Runs only when no other process button or load step holds the flag; Finally sets it back
        ' even when the action throws.
        If bEnableEvents = True Then
            bEnableEvents = False
            Try
                Try
                    If CtrL_BookCapture1 IsNot Nothing Then
                        ' Reads NUM_DOC from the first header row of the general book. A missing
                        ' row or a DBNull value throws and is reported by the inner Catch.
                        Dim NumDoc As Integer = CInt(Convert.ToInt64(CtrL_BookCapture1.BookDataset.dtEnc.Rows(0)("NUM_DOC")))
                        ' The process action runs only for a positive document number; zero or a
                        ' negative value does nothing.
                        If NumDoc > 0 Then
                            CLS_ProcessButtons.PerformProcessButton(e, CtrL_BookCapture1.BookDataset.dtEnc.Rows(0))
                        End If
                    End If
                Catch ex As Exception
                    MessageBox.Show(String.Format("ProcessButtons_OnProcessButtonClick: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End Try
            Finally
                bEnableEvents = True
            End Try
        End If
    End Sub

#End Region

#Region "CallBack Progress"

    ''' <summary>
    ''' Dispatches the background steps by their StepCustom name. Its ERROR, SHOWLOADING,
    ''' SHOWGENERALBOOK and HIDELOADING steps come from LoadGeneralBook.
    ''' </summary>
    Private Sub Callback_GralCallBack(sender As Object, e As CLS_BackgroundResponse)
        Try
            Select Case e.Response.StepCustom
                Case "ERROR" : MessageBox.Show(e.Response.StrValue, "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                ' The splash and the events flag move together, so user actions are blocked
                ' exactly while the splash is up.
                Case "SHOWLOADING" : bEnableEvents = False : splash.Show()
                Case "HIDELOADING" : bEnableEvents = True : splash.Hide()
                Case "SHOWGENERALBOOK"
                    ' The loading task can finish after the control has been closed, so a disposed
                    ' control ignores the result.
                    If Not (Me.IsDisposed) AndAlso e.Response.Obj IsNot Nothing Then
                        CtrL_BookCapture1 = TryCast(e.Response.Obj, CTRL_BookCapture)
                        If CtrL_BookCapture1 IsNot Nothing Then
                            ' Keys are captured before the pages are built; the page filters, the
                            ' query values and the later change detection all depend on this first
                            ' reading.
                            OriginalKeyValues = GetHeaderKeysValues()
                            LoadPages()

                            ' The saved layout is applied only after LoadPages has created the
                            ' tabs, so that pages missing from it can be inserted and empty groups
                            ' pruned.
                            RestoreLayout()
                            Me.Controls.Add(CtrL_BookCapture1)
                            CtrL_BookCapture1.BringToFront()

                        End If
                    End If
                Case "SHOWPROCESSBUTTONS"
                    If Not (Me.IsDisposed) AndAlso e.Response.Obj IsNot Nothing Then
                        Dim Buttons As List(Of DockPanel) = TryCast(e.Response.Obj, List(Of DockPanel))
                        If Buttons IsNot Nothing AndAlso Buttons.Count > 0 Then
                            ' The saved dock layout is keyed by the parent form name, the dock
                            ' manager name and IntegratorKey.
                            Dim xmlProcessLayout As String = CLS_ControlsLayouts.GetLayoutXml(Me.ParentForm.Name, "ButtonsDockManager", IntegratorKey)
                            ProcessButtons.AddProcessPanels(ButtonsDockManager, Buttons, xmlProcessLayout)
                        End If
                    End If
            End Select
        Catch ex As Exception
            MessageBox.Show(String.Format("Callback_GralCallBack: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns False and explains why when the record cannot be saved. It checks, in order: empty
    ''' parent keys, the general book's own validation, then each loaded page. The first failing
    ''' page is selected as the active tab.
    ''' </summary>
    Public Function FormIsValid() As Boolean
        Try
            Dim PrimaryKeys As List(Of ParentKeyFieldValue) = GetHeaderKeysValues()
            If PrimaryKeys.Count > 0 Then
                Dim EmptyPrimaryKeys As New StringBuilder
                For Each oField In PrimaryKeys
                    ' A key counts as empty when it is DBNull, Nothing or whitespace. For example,
                    ' keys FOLIO and SERIE both empty give the message text "[FOLIO],[SERIE]".
                    If Not (Not IsDBNull(oField.FieldValue) AndAlso oField.FieldValue IsNot Nothing) OrElse String.IsNullOrWhiteSpace(oField.FieldValue.ToString) Then
                        If Not (String.IsNullOrWhiteSpace(EmptyPrimaryKeys.ToString)) Then EmptyPrimaryKeys.Append(",")
                        EmptyPrimaryKeys.Append(String.Format("[{0}]", oField.FieldName))
                    End If
                Next
                If Not (String.IsNullOrWhiteSpace(EmptyPrimaryKeys.ToString)) Then
                    MessageBox.Show(String.Format("Los campos padre relacionales no pueden estar vacios: {0}", EmptyPrimaryKeys.ToString), "Información", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Return False
                End If
            End If
            ' The general book's own validation is checked only after the parent keys are known
            ' not to be empty.
            If (CtrL_BookCapture1.objDocumentUI.DataIsValid = False) Then
                Return False
            End If

            For Each oPage As IntegratorPage In PagesList
                ' Pages never shown have no editor, so they have nothing to validate.
                If (oPage.Editor Is Nothing) Then Continue For
                Dim EditorType As Type = oPage.Editor.GetType
                ' Exact type comparison. Only a control that is exactly CTRL_BookCapture takes
                ' this branch; any other editor type is tried as a tabular control.
                If (EditorType = GetType(CTRL_BookCapture)) Then
                    Dim CtrlBook As CTRL_BookCapture = TryCast(oPage.Editor, CTRL_BookCapture)
                    If (CtrlBook IsNot Nothing AndAlso CtrlBook.objDocumentUI.DataIsValid = False) Then
                        If (TabbedPagesGroups.Contains(oPage)) Then
                            TabbedPagesGroups.SelectedTabPage = oPage
                        End If
                        Return False
                    End If
                Else
                    Dim Ctrlbook As TabularBookXtraUserControl = TryCast(oPage.Editor, TabularBookXtraUserControl)
                    ' An enabled header panel on a tabular page is treated as a capture still in
                    ' progress, so saving is refused until the user finishes it.
                    If Ctrlbook IsNot Nothing AndAlso Ctrlbook.HeaderViewPanelControl.Enabled = True Then
                        MessageBox.Show(String.Format("Primero finalice la captura de la página <{0}>.", oPage.IntegratorPageInfo.Description), "Información", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                        If (TabbedPagesGroups.Contains(oPage)) Then
                            TabbedPagesGroups.SelectedTabPage = oPage
                        End If
                        Return False
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            Throw New Exception(String.Format("FormIsValid: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Saves the general book first, then each page in PagesList order, all inside one transaction.
    ''' A document is committed only when the general book reports SavedDocument; any exception
    ''' rolls back and restores the snapshots.
    ''' </summary>
    Public Sub Save()
        Dim bSaved As Boolean = False
        Try
            ' Moves focus off the capture editors before validation runs.
            Me.ParentRibbonControl.Focus()
            If (Me.FormIsValid) Then
                ' The rows as they stand before the save: a rollback puts them back, so that a new
                ' try writes them all again.
                Dim Snapshots As List(Of KeyValuePair(Of DataTable, DataTable)) = TakeSnapshots()
                Try
                    'Marcamos el inicio de la transacción
                    PROCNASA.DataAccess.SqlHelper.CHKConnections = New CLS_CHKConnections
                    PROCNASA.DataAccess.SqlHelper.CHKConnections.StartConnectionsAndTransactions()
                    ' Key values are read once, before the general book saves, and the same list
                    ' is stamped into every page.
                    Dim PrimaryKeys As List(Of ParentKeyFieldValue) = GetHeaderKeysValues()
                    ' The general book is saved through its own save button, so its save logic
                    ' runs unchanged inside the transaction opened above.
                    CtrL_BookCapture1.SaveBarButtonItem.PerformClick()

                    If (CtrL_BookCapture1.SavedDocument) Then
                        ' Loaded one-to-one pages get their key fields set and then save through
                        ' their own button. Tabular pages get their rows stamped, update their
                        ' dataset and upload their file fields.
                        For Each oPage In PagesList
                            If (oPage.Editor IsNot Nothing) Then

                                Dim EditorType As Type = oPage.Editor.GetType
                                If (EditorType = GetType(CTRL_BookCapture)) Then
                                    Dim CtrlBook As CTRL_BookCapture = TryCast(oPage.Editor, CTRL_BookCapture)
                                    If (CtrlBook IsNot Nothing) Then
                                        SetRelationalKey(CtrlBook, oPage.IntegratorPageInfo, PrimaryKeys)
                                        CtrlBook.SaveBarButtonItem.PerformClick()
                                    End If
                                ElseIf (EditorType = GetType(TabularBookXtraUserControl)) Then
                                    Dim Ctrlbook As TabularBookXtraUserControl = TryCast(oPage.Editor, TabularBookXtraUserControl)
                                    If (Ctrlbook IsNot Nothing) Then
                                        SetRelationalKey(Ctrlbook, oPage.IntegratorPageInfo, PrimaryKeys)
                                        Ctrlbook.BookDataset.Update()
                                        ' Errors in this upload are shown in a message and not
                                        ' rethrown, so Save still goes on to commit.
                                        upLoadFiles_FromGrid_AdditionalBooks(Ctrlbook, Ctrlbook.BookId)
                                    End If
                                End If
                            Else
                                ' A header page whose tab was never opened has no editor to carry
                                ' the keys, so a changed parent key is written for it directly.
                                If (oPage.IntegratorPageInfo.PageType = CLS_IntegratorPage_Info.ePageType.Header) Then
                                    SaveRelationalKeyValues(oPage.IntegratorPageInfo, PrimaryKeys)
                                End If
                            End If
                        Next


                        'Cerramos la transación correctamente.
                        PROCNASA.DataAccess.SqlHelper.CHKConnections.CloseWithCommit()
                        bSaved = True
                        MessageBox.Show(String.Format("Documento grabado correctamente."), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        ' The general book saved nothing, so the started transaction ends here.
                        PROCNASA.DataAccess.SqlHelper.CHKConnections.CloseWithRollBack()
                    End If

                Catch ex As Exception
                    ' The rollback undoes the database writes. The snapshot restore then puts the
                    ' in-memory rows back into their pre-save state, so that a retry sends them
                    ' again.
                    PROCNASA.DataAccess.SqlHelper.CHKConnections.CloseWithRollBack()
                    RestoreSnapshots(Snapshots)
                    Throw ex
                End Try
            End If

        Catch ex As Exception
            MessageBox.Show(String.Format("Save: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Finally
            ' Runs even after an exception. The form closes with OK only when the transaction was
            ' committed.
            If Not (Me.ParentForm Is Nothing) AndAlso bSaved Then
                Me.ParentForm.DialogResult = Windows.Forms.DialogResult.OK
                Me.ParentForm.Close()
            End If
        End Try
    End Sub

    ''' <summary>Each table that Save writes (the general book's and the loaded pages'), paired with a copy of its rows.</summary>
    Private Function TakeSnapshots() As List(Of KeyValuePair(Of DataTable, DataTable))
        ' The general book's header and detail tables always come first. Each page then adds its
        ' own tables: both for a book page, the header table for a tabular page, and none for a
        ' report page or a page never shown.
        Dim Tables As New List(Of DataTable) From {CtrL_BookCapture1.BookDataset.dtEnc, CtrL_BookCapture1.BookDataset.dtDet}
        For Each oPage In PagesList
            If TypeOf oPage.Editor Is CTRL_BookCapture Then
                Tables.AddRange({DirectCast(oPage.Editor, CTRL_BookCapture).BookDataset.dtEnc, DirectCast(oPage.Editor, CTRL_BookCapture).BookDataset.dtDet})
            ElseIf TypeOf oPage.Editor Is TabularBookXtraUserControl Then
                Tables.Add(DirectCast(oPage.Editor, TabularBookXtraUserControl).BookDataset.HeaderTable)
            End If
        Next
        ' Tables that are Nothing are dropped. Each remaining table is paired with a full copy
        ' taken by DataTable.Copy, which keeps its rows and their row states.
        Return Tables.Where(Function(t) t IsNot Nothing).Select(Function(t) New KeyValuePair(Of DataTable, DataTable)(t, t.Copy())).ToList()
    End Function

    ''' <summary>Gives each table back the copied rows, with their pending changes.</summary>
    Private Shared Sub RestoreSnapshots(Snapshots As List(Of KeyValuePair(Of DataTable, DataTable)))
        For Each Snapshot In Snapshots
            ' The table is emptied first, so rows accepted during the failed save do not remain
            ' next to the imported copies.
            Snapshot.Key.Clear()
            For Each Row As DataRow In Snapshot.Value.Rows
                ' ImportRow keeps each row's RowState and its original values, so Added and
                ' Modified rows are sent again on the next save.
                Snapshot.Key.ImportRow(Row)
            Next
        Next
    End Sub

    ''' <summary>
    ''' For a page that was never loaded, builds a table of (child field, old parent value, new
    ''' parent value) for each of its relations. It sends the table to the server only when at least
    ''' one value changed.
    ''' </summary>
    Private Sub SaveRelationalKeyValues(PageInfo As CLS_IntegratorPage_Info, Claves As List(Of ParentKeyFieldValue))
        Try
            Dim dtChange As DataTable = New DataTable
            dtChange.Columns.Add("FieldName", GetType(String))
            dtChange.Columns.Add("OldValue", GetType(String))
            dtChange.Columns.Add("NewValue", GetType(String))

            ' 1-Verificamos si existe un cambio y lo agregamos a la dt
            Dim Modified As Integer = 0
            For Each oField As CLS_IntegratorPage_Info.CLS_FieldRelation_Info In PageInfo.FieldsRelations
                ' Both lookups match parent field names exactly (case-sensitive), unlike the
                ' case-insensitive lookups used by SetRelationalKey.
                Dim OldValue As ParentKeyFieldValue = OriginalKeyValues.Find(Function(x) x.FieldName = oField.ParentFieldName)
                Dim NewValue As ParentKeyFieldValue = Claves.Find(Function(x) x.FieldName = oField.ParentFieldName)
                ' A row is added for every relation, changed or not. For example, FOLIO changing
                ' from 10 to 12 plus an unchanged SERIE gives two rows, Modified = 1, and both
                ' rows are sent.
                dtChange.Rows.Add(oField.FieldName, OldValue.FieldValue, NewValue.FieldValue)
                ' Object.Equals compares the boxed values, so a value of a different type with the
                ' same text still counts as a change.
                If Not (OldValue.FieldValue.Equals(NewValue.FieldValue)) Then
                    Modified = Modified + 1
                End If
            Next
            If (Modified > 0 AndAlso dtChange.Rows.Count > 0) Then
                Dim BAL As New CLS_INTEGRATOR
                BAL.SaveRelationalFieldValue(PageInfo.BookName, dtChange)
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("SaveRelationalKeyValues: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Carga los archivos cargados en cada tabular
    ''' </summary>
    Private Sub upLoadFiles_FromGrid_AdditionalBooks(ByVal HeaderEditor As TabularBookXtraUserControl, ByVal BookId As Integer)
        Try
            ' Uploads the file fields of the tabular page's current header rows, using each row's
            ' cve_enc as the record key.
            Dim dt As DataTable = HeaderEditor.BookDataset.HeaderTable

            If (dt IsNot Nothing AndAlso dt.Rows.Count > 0) Then

                ' CurrentRows leaves out deleted rows, so no file is uploaded for a row the user
                ' removed.
                Dim lstResults() As DataRow = dt.Select("", "", DataViewRowState.CurrentRows)

                If lstResults.Length > 0 Then
                    For Each dr As DataRow In lstResults
                        For Each field As CLS_Template_Fields In HeaderEditor.HeaderFields

                            With field
                                ' Only header fields of type TEXTO or ARCHIVO are sent. The value
                                ' uploaded is the row's trimmed text in the column named after the
                                ' field.
                                If field.FieldType = "TEXTO" Or field.FieldType = "ARCHIVO" Then

                                    Dim bals As New CLS_FileFieldAttachmentBAL
                                    ' A row whose cve_enc is DBNull is skipped.
                                    If (Not IsDBNull(dr("cve_enc"))) Then
                                        bals.UploadFile(BookId, "E", dr("cve_enc").ToString.Trim, .FieldName, gUsuario.Iniciales, dr(.FieldName.Trim).ToString.Trim)
                                    End If
                                End If
                            End With
                        Next
                    Next
                End If

            End If

        Catch ex As Exception
            MessageBox.Show(String.Format("upLoadFiles_FromGrid_AdditionalBooks: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Entry point. The splash, the callback and the process buttons are set up, then the
    ''' configuration is read synchronously, because LoadGeneralBook needs BookInfo and ViewId. The
    ''' two loads then run on separate tasks.
    ''' </summary>
    Public Sub LoadData()
        Try
            splash = New CTRL_LoadingSplash(Me, CTRL_LoadingSplash.eLoadingType.Circle)
            splash.Show("Espere un momento", "Cargando controles...")
            Callback = New CLS_BackgroundCallBack
            AddHandler Callback.GralCallBack, AddressOf Me.Callback_GralCallBack
            ProcessButtons = New CLS_ProcessButtons
            AddHandler ProcessButtons.OnProcessButtonClick, AddressOf Me.ProcessButtons_OnProcessButtonClick
            LoadIntegratorConfig()

            ' LoadGeneralBook reports its progress only through Callback events. Its result
            ' reaches the screen in the SHOWGENERALBOOK step.
            Task.Factory.StartNew(Sub()
                                      LoadGeneralBook()
                                  End Sub)
            ' The process buttons load in parallel with the general book and are given the same
            ' Callback.
            Task.Factory.StartNew(Sub()
                                      ProcessButtons.LoadProcessButtons(Callback, CLS_ButtonInfo.eProgramName.Integrator, CLS_ButtonInfo.eSectionProgramName.CapturaInsumos, IntegratorId)
                                  End Sub)
        Catch ex As Exception
            Throw New Exception(String.Format("LoadData: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the configuration, the book and the view. Each step that finds nothing throws with
    ''' a message, and the exception reaches the caller of LoadData.
    ''' </summary>
    Private Sub LoadIntegratorConfig()
        ' At least one identifier is required. A positive Id or a non-blank key passes.
        If (IntegratorId <= 0 AndAlso String.IsNullOrWhiteSpace(IntegratorKey)) Then Throw New Exception("No se recibió el Id o la clave del integrador.")
        ' The Id wins when it is positive; the key is tried only when the Id finds nothing or is
        ' not positive.
        If (IntegratorId > 0) Then
            IntegradorConfigInfo = IntegratorConfigBal.GetIntegratorConfig(IntegratorId)
            If (IntegradorConfigInfo Is Nothing) Then
                If (Not (String.IsNullOrWhiteSpace(IntegratorKey))) Then
                    IntegradorConfigInfo = IntegratorConfigBal.GetIntegratorConfig(IntegratorKey)
                End If
            End If
        Else
            If (Not (String.IsNullOrWhiteSpace(IntegratorKey))) Then
                IntegradorConfigInfo = IntegratorConfigBal.GetIntegratorConfig(IntegratorKey)
            End If
        End If
        If (IntegradorConfigInfo Is Nothing) Then Throw New Exception("No fue posible cargar el integrador")
        If (String.IsNullOrWhiteSpace(IntegradorConfigInfo.BookName)) Then Throw New Exception("No se encontró el nombre del book a cargar. Verifique su configuración.")

        ' Writing back both values means IntegratorKey is set even when only the Id was given, so
        ' the layout lookups keyed by IntegratorKey work.
        IntegratorId = IntegradorConfigInfo.Id
        IntegratorKey = IntegradorConfigInfo.Key

        BookInfo = BookBal.GetBook(IntegradorConfigInfo.BookName.Trim())
        If (BookInfo Is Nothing) Then Throw New Exception(String.Format("No se encontró el Book con el nombre <{0}>", IntegradorConfigInfo.BookName.Trim))

        ' Default view is the book's template. A ViewKey overrides it only when it resolves to an
        ' id above zero; otherwise the template stays.
        Me.m_ViewId = BookInfo.TemplateId ' Asignamos el View del libro
        If Not (String.IsNullOrWhiteSpace(IntegradorConfigInfo.ViewKey)) Then ' Verificamos si no se le asignó otro view al Integrador
            Dim ViewBal As New CLS_View
            Dim ViewId As Integer = ViewBal.GetId(IntegradorConfigInfo.ViewKey.Trim)
            If (ViewId > 0) Then
                Me.m_ViewId = ViewId
            End If
        End If



    End Sub

    ''' <summary>
    ''' Builds the general book control with its data loaded and hands it to the UI through
    ''' SHOWGENERALBOOK. HIDELOADING is sent in Finally, so the splash always closes and events are
    ''' re-enabled, even after an ERROR step.
    ''' </summary>
    Private Sub LoadGeneralBook()
        Try
            Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "SHOWLOADING"})

            Dim BookCapture As New CTRL_BookCapture
            With BookCapture
                .Cursor = Cursors.Default
                .Dock = DockStyle.Fill
                .Name = "CtrL_BookCapture1"
                .PanelControl1.Visible = False
                .BookId = BookInfo.Id
                .TemplateId = Me.ViewId
                ' OnlyOneDocument with DocumentNumber = SelectedId opens that single document.
                .DocumentNumber = Me.SelectedId
                .OnlyOneDocument = True
                .LoadData()
            End With
            Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "SHOWGENERALBOOK", .Obj = BookCapture})
        Catch ex As Exception
            Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "ERROR", .StrValue = String.Format("LoadGeneralBook: {0}", ex.Message)})
        Finally
            Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "HIDELOADING"})
        End Try
    End Sub

    ''' <summary>
    ''' Moves the general book's details group into the tab group, then adds one tab per configured
    ''' page. Only the tab shells are created here; the editors come later from
    ''' PageLayoutControlGroup_Shown.
    ''' </summary>
    Private Sub LoadPages()
        If (IntegradorConfigInfo IsNot Nothing AndAlso IntegradorConfigInfo.Pages IsNot Nothing) Then
            If (IntegradorConfigInfo.Pages.Count > 0) Then
                Try
                    ' The details group becomes the first tab, so selecting index 0 below shows
                    ' the details, and the config pages follow it.
                    MoveDetailsIntoTabbedPages()
                    For Each oPage As CLS_IntegratorPage_Info In IntegradorConfigInfo.Pages
                        ' Creates the tab group only on the first pass, so the pages still get a
                        ' group when the book has no details group.
                        AddTabbedPages()
                        Dim page As New IntegratorPage
                        With page
                            .IntegratorPageInfo = oPage
                            .Padding = New DevExpress.XtraLayout.Utils.Padding(0)
                            ' The group name is the page name with special characters removed plus
                            ' "Group". RestoreLayout and AddNewPagesInlayout find the groups by
                            ' these names.
                            .Name = Funciones.RemoveSpecialCharacters(oPage.Name) & "Group"
                            .AllowCustomizeChildren = False
                            .Text = oPage.Name
                            .OptionsToolTip.AllowHtmlString = DefaultBoolean.True
                            .OptionsToolTip.ToolTipTitle = oPage.Name
                            .OptionsToolTip.ToolTip = String.Format("{0}<br><b>Contoso Labs</b>", oPage.Description)
                            ' Lazy loading hook: nothing is built for a page until its tab is
                            ' first shown.
                            AddHandler .Shown, AddressOf PageLayoutControlGroup_Shown
                        End With
                        TabbedPagesGroups.AddTabPage(page)
                        PagesList.Add(page)
                    Next
                    If (TabbedPagesGroups IsNot Nothing AndAlso TabbedPagesGroups.TabPages.Count > 0) Then
                        TabbedPagesGroups.SelectedTabPageIndex = 0
                    End If
                Catch ex As Exception
                    Throw New Exception(String.Format("LoadPages: {0}", ex.Message))
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a page's editor the first time its tab is shown. It shows a loading label, builds the
    ''' editor on a background task, then swaps the label for the editor once the await returns.
    ''' </summary>
    Private Async Sub PageLayoutControlGroup_Shown(ByVal sender As Object, ByVal e As EventArgs)
        Dim Page As IntegratorPage = TryCast(sender, IntegratorPage)
        Try
            ' Does nothing if a load is already running or the editor already exists. A page whose
            ' load failed has Editor still Nothing, so showing it again retries.
            If Not (Page Is Nothing) AndAlso Not (Page.LoadingEditor) AndAlso Page.Editor Is Nothing Then
                Try
                    Page.LoadingEditor = True
                    Page.AddItem(GetLoadingItem(Page.Name, "Cargando..."))
                    ' LoadPageEditor runs off the UI thread; the await then continues on the UI
                    ' thread's synchronization context, where the layout can be changed.
                    Dim editorTask As Task(Of Control) = Task.Factory.StartNew(Function() LoadPageEditor(Page.IntegratorPageInfo))
                    Await editorTask
                    ' The screen may close while the editor builds. A disposed control leaves the
                    ' result unused.
                    If Me.IsDisposed Then Exit Sub
                    Try
                        ' Layout updates are suspended so that removing the loading label and
                        ' adding the editor happen as one redraw.
                        CtrL_BookCapture1.GeneralLayoutControl.SuspendLayout()
                        CtrL_BookCapture1.GeneralLayoutControl.BeginUpdate()
                        ' Removes the loading item added above before the editor's item goes in.
                        Page.Clear()
                        Page.Editor = editorTask.Result
                        Page.AddItem(GetLayoutItem(Page.Editor, Page.IntegratorPageInfo.Name, Page.IntegratorPageInfo.Description, False))
                    Finally
                        CtrL_BookCapture1.GeneralLayoutControl.EndUpdate()
                        CtrL_BookCapture1.GeneralLayoutControl.ResumeLayout(True)
                    End Try
                Finally
                    ' LoadingEditor is cleared on both success and failure, allowing a retry after
                    ' a failure.
                    If Not Me.IsDisposed Then Page.LoadingEditor = False
                End Try
            End If
        Catch ex As Exception
            If Not Me.IsDisposed Then
                ' Clearing the page removes the loading label, so a failed page shows empty rather
                ' than stuck on "Cargando...".
                If Page IsNot Nothing Then Page.Clear()
                MessageBox.Show(String.Format("PageLayoutControlGroup_Shown: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Picks the editor from the page type and relation type: a book capture for one-to-one
    ''' headers, a tabular grid for one-to-many headers, and a report viewer for queries. Any other
    ''' combination returns Nothing, and the page then gets a layout item with no control.
    ''' </summary>
    Private Function LoadPageEditor(PageInfo As CLS_IntegratorPage_Info) As Control
        Try
            If (PageInfo IsNot Nothing) Then
                Select Case PageInfo.PageType
                    Case CLS_IntegratorPage_Info.ePageType.Header
                        Select Case PageInfo.RelationType
                            Case CLS_IntegratorPage_Info.eRelationType.OneToOne : Return Page_OneToOne(PageInfo)
                            Case CLS_IntegratorPage_Info.eRelationType.OneToMany : Return Page_OneToMany(PageInfo)
                        End Select
                    Case CLS_IntegratorPage_Info.ePageType.Query
                        Return Page_Query(PageInfo)
                End Select
            End If
            Return Nothing
        Catch ex As Exception
            Throw New Exception(String.Format("LoadPageEditor: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Opens the single child document that matches the parent keys, or none when no document
    ''' matches. Returns Nothing when the book name does not resolve to an id above zero.
    ''' </summary>
    Private Function Page_OneToOne(PageInfo As CLS_IntegratorPage_Info) As Control
        Dim BookId As Integer = BookBal.GetId(PageInfo.BookName)
        If (BookId > 0) Then
            ' Cargamos el ViewId
            Dim ViewId As Integer = 0
            ' The view stays 0 unless the page's ViewKey resolves to a positive id; the book's own
            ' template is not looked up here.
            If Not (String.IsNullOrWhiteSpace(PageInfo.ViewKey)) Then ' Verificamos si no se le asignó otro view al Integrador
                Dim ViewBal As New CLS_View
                Dim PageViewId As Integer = ViewBal.GetId(PageInfo.ViewKey.Trim)
                If (PageViewId > 0) Then
                    ViewId = PageViewId
                End If
            End If
            ' Obtenemos el filtro por los campos relacionados
            Dim Filtro As String = GetFilter(PageInfo.FieldsRelations)
            ' "0>1" is a condition that is never true, so a missing or incomplete relation matches
            ' no document instead of every document.
            If (String.IsNullOrWhiteSpace(Filtro)) Then Filtro = "0>1"
            Dim IntegradorBal As New CLS_INTEGRATOR
            Dim DocumentId As Integer = IntegradorBal.GetDocumentId(PageInfo.BookName, Filtro)

            Dim BookCapture As New CTRL_BookCapture
            With BookCapture
                .Name = Funciones.RemoveSpecialCharacters(PageInfo.Name) & "BookCapture"
                .PanelControl1.Visible = False
                .BookId = BookId
                .TemplateId = ViewId
                .DocumentNumber = DocumentId
                .OnlyOneDocument = True
            End With
            BookCapture.LoadData()
            ' Relation fields are locked, so the user cannot change the values copied from the
            ' parent.
            SetReadOnlyRelationalFields(BookCapture, PageInfo)
            Return BookCapture
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a grid over the child book's rows that match the parent keys. New rows default to the
    ''' parent's key values, and the Add and Edit buttons re-stamp the keys.
    ''' </summary>
    Private Function Page_OneToMany(PageInfo As CLS_IntegratorPage_Info) As Control
        Dim AdditionalBookInfo As CLS_BookInfo = BookBal.GetBook(PageInfo.BookName)
        If (AdditionalBookInfo IsNot Nothing) Then
            ' Starts from the child book's template; a ViewKey that resolves to a positive id
            ' overrides it.
            Dim ViewId As Integer = AdditionalBookInfo.TemplateId
            ' Cargamos el ViewId
            If (Not String.IsNullOrWhiteSpace(PageInfo.ViewKey)) Then ' Verificamos si no se le asignó otro view al Integrador
                Dim ViewBal As New CLS_View
                Dim PageViewId As Integer = ViewBal.GetId(PageInfo.ViewKey.Trim)
                If (PageViewId > 0) Then
                    ViewId = PageViewId
                End If
            End If

            Dim Tabular As New TabularBookXtraUserControl
            With Tabular
                .Name = Funciones.RemoveSpecialCharacters(PageInfo.Name) & "TabularControl"
                .TemplateId = ViewId
                Dim Filtro As String = GetFilter(PageInfo.FieldsRelations)
                ' A new parent (SelectedId of zero or less) cannot have children yet, so the
                ' never-true "0>1" condition loads an empty grid.
                If (String.IsNullOrWhiteSpace(Filtro) OrElse SelectedId <= 0) Then Filtro = "0>1"
                Dim BookDataset As New CLS_BookDataset(AdditionalBookInfo.Id, Filtro)
                ' When the header table is Nothing, the dataset, the book id and the docking are
                ' not set on the control.
                If (BookDataset.HeaderTable IsNot Nothing) Then
                    For Each ofield As CLS_IntegratorPage_Info.CLS_FieldRelation_Info In PageInfo.FieldsRelations
                        If (String.IsNullOrWhiteSpace(ofield.ParentFieldName)) Then Continue For
                        ' The column defaults take the parent value as text from
                        ' GetHeaderKeyValue, so a row added in the grid starts with the parent key
                        ' filled in.
                        BookDataset.HeaderTable.Columns(ofield.FieldName).DefaultValue = GetHeaderKeyValue(ofield.ParentFieldName)
                    Next
                    .BookDataset = BookDataset
                    .BookId = AdditionalBookInfo.Id
                    .Dock = DockStyle.Fill
                End If
            End With
            SetReadOnlyRelationalFields(Tabular, PageInfo)
            ' The Edit button shares the Add handler, so the keys are re-applied to all rows on
            ' either action.
            AddHandler Tabular.tsbAdd.Click, AddressOf OneToManyAdd_Click
            AddHandler Tabular.tsbEdit.Click, AddressOf OneToManyAdd_Click
            Return Tabular
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a report viewer whose parameters are the parent key values from when the general book
    ''' was loaded. Returns Nothing when the report key finds no report.
    ''' </summary>
    Private Function Page_Query(PageInfo As CLS_IntegratorPage_Info) As Control
        Dim ReportBAL As New CLS_ReportBAL
        Dim ReportInfo As CLS_ReportInfo = ReportBAL.GetReport(PageInfo.ReportKey)
        If (ReportInfo IsNot Nothing) Then
            Dim ReportVariables As List(Of CLS_ReportQuestionInfo) = ReportBAL.GetReportVariables(ReportInfo.Id)
            Dim ReportCtrl As New CTRL_ReportViewer(ReportInfo, New ArrayList)
            With ReportCtrl
                .Name = Funciones.RemoveSpecialCharacters(PageInfo.Name) & "ReportViewer"
                .FilterBarXtraUserControl1.Enabled = False
                .FilterBarXtraUserControl1.Visible = False
            End With

            'Cargamos los valores de los campos relacionados
            Dim ReportValues As New Hashtable
            ' Each relation becomes a report parameter named after its child field.
            For Each ofield As CLS_IntegratorPage_Info.CLS_FieldRelation_Info In PageInfo.FieldsRelations
                Dim OldValue As ParentKeyFieldValue = OriginalKeyValues.Find(Function(x) x.FieldName = ofield.ParentFieldName)
                ' Every relation must name a parent field that was captured in OriginalKeyValues;
                ' otherwise page loading fails with this message.
                If (OldValue Is Nothing) Then Throw New Exception(String.Format("No se encontró el campo padre relacional [{0}].", ofield.ParentFieldName))
                ' A Nothing value is passed as DBNull.Value.
                ReportValues.Add(ofield.FieldName, If(OldValue.FieldValue IsNot Nothing, OldValue.FieldValue, DBNull.Value))
            Next
            ReportCtrl.LoadReportData(ReportValues)
            Return ReportCtrl
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a filter text from the captured parent values, with text quoting. For example, a
    ''' relation CLIENTE to parent NOMBRE with value O'Neil gives "[CLIENTE] = 'O'Neil'" with the
    ''' quote doubled; a second relation is joined with " AND ".
    ''' </summary>
    Private Function GetFilter(ByVal Relations As List(Of CLS_IntegratorPage_Info.CLS_FieldRelation_Info)) As String
        Dim StbFilter As New StringBuilder
        For Each oRelation As CLS_IntegratorPage_Info.CLS_FieldRelation_Info In Relations
            ' Any relation without a parent field makes the whole filter empty. Both callers then
            ' switch to "0>1".
            If (String.IsNullOrWhiteSpace(oRelation.ParentFieldName)) Then Return String.Empty
            'Obtenemos el valor del campo padre
            Dim fieldInfo As ParentKeyFieldValue = OriginalKeyValues.Find(Function(x) x.FieldName = oRelation.ParentFieldName)
            ' A relation whose parent value was never captured is skipped rather than matched
            ' against an empty value.
            If (Not (fieldInfo Is Nothing)) Then
                If Not (String.IsNullOrWhiteSpace(StbFilter.ToString)) Then StbFilter.Append(" AND ")
                Dim Parte As String = String.Format("[{0}] = '{1}'", oRelation.FieldName, Convert.ToString(fieldInfo.FieldValue).Replace("'", "''"))
                StbFilter.Append(Parte)
            End If
        Next
        Return StbFilter.ToString
    End Function

    ''' <summary>
    ''' Walks up the parent chain starting above the given control and returns the first ancestor
    ''' whose type is exactly TabularBookXtraUserControl, or Nothing at the top.
    ''' </summary>
    Private Function FindTabularBook(ctrl As Control) As TabularBookXtraUserControl
        Try
            If (ctrl IsNot Nothing AndAlso ctrl.Parent IsNot Nothing) Then
                Dim Parent As Control = ctrl.Parent
                If (Parent.GetType = GetType(TabularBookXtraUserControl)) Then Return DirectCast(Parent, TabularBookXtraUserControl)
                ' Recursion ends when a control has no parent.
                Return FindTabularBook(Parent)
            End If
            Return Nothing
        Catch ex As Exception
            Throw New Exception(String.Format("FindTabularBook: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Obtiene todos los campos padre relacionales
    ''' </summary>
    Private Function GetHeaderKeysValues() As List(Of ParentKeyFieldValue)
        Try
            ' Collects each distinct parent field named by any page relation, with its value from
            ' the general book's first header row. Pages without relations add nothing, so the
            ' result can be empty.
            Dim HeaderKeysValues As New List(Of ParentKeyFieldValue)
            For Each oIntegratorPage As CLS_IntegratorPage_Info In IntegradorConfigInfo.Pages
                If (oIntegratorPage.FieldsRelations Is Nothing OrElse oIntegratorPage.FieldsRelations.Count <= 0) Then Continue For
                For Each oField As CLS_IntegratorPage_Info.CLS_FieldRelation_Info In oIntegratorPage.FieldsRelations
                    ' Duplicates are detected ignoring case: two pages relating to FOLIO and folio
                    ' yield one entry.
                    Dim Key As ParentKeyFieldValue = HeaderKeysValues.Find(Function(x) Not (String.IsNullOrWhiteSpace(x.FieldName)) AndAlso x.FieldName.Equals(oField.ParentFieldName, StringComparison.OrdinalIgnoreCase))
                    If (Key Is Nothing) Then
                        ' Needs the general book loaded with at least one header row, and every
                        ' parent field name must exist as a column; otherwise the call throws.
                        Dim FieldValue As Object = CtrL_BookCapture1.BookDataset.dtEnc(0).Item(oField.ParentFieldName)
                        HeaderKeysValues.Add(New ParentKeyFieldValue With {.FieldName = oField.ParentFieldName, .FieldValue = FieldValue})
                    End If
                Next
            Next
            Return HeaderKeysValues
        Catch ex As Exception
            Throw New Exception(String.Format("GetParentKeyValues: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Copies parent key values into the editors of a one-to-one page. It looks only at the direct
    ''' children of the header panel and matches field names ignoring case.
    ''' </summary>
    Private Sub SetRelationalKey(ByRef BookCapture As CTRL_BookCapture, ByVal PageInfo As CLS_IntegratorPage_Info, ParentKeys As List(Of ParentKeyFieldValue))
        Try
            ' Nothing to do when the editor chain, the page info or the keys are missing, or when
            ' the key list is empty.
            If Not (BookCapture Is Nothing OrElse BookCapture.objDocumentUI Is Nothing OrElse BookCapture.objDocumentUI.HeaderPanel Is Nothing OrElse PageInfo Is Nothing OrElse ParentKeys Is Nothing OrElse ParentKeys.Count <= 0) Then

                For Each oCtrl As Control In BookCapture.objDocumentUI.HeaderPanel.Controls
                    Dim CtrlBase As CTRL_BASE = TryCast(oCtrl, CTRL_BASE)
                    If Not (CtrlBase Is Nothing OrElse CtrlBase.Field Is Nothing) Then
                        Dim Relation As CLS_IntegratorPage_Info.CLS_FieldRelation_Info = PageInfo.FieldsRelations.Find(Function(x) Not (String.IsNullOrWhiteSpace(x.FieldName)) AndAlso x.FieldName.Equals(CtrlBase.Field.FieldName, StringComparison.OrdinalIgnoreCase))
                        If Not (Relation Is Nothing) Then
                            'Obtenemos el valor del campo padre
                            Dim fieldInfo As ParentKeyFieldValue = ParentKeys.Find(Function(x) Not (String.IsNullOrWhiteSpace(x.FieldName)) AndAlso x.FieldName.Equals(Relation.ParentFieldName, StringComparison.OrdinalIgnoreCase))
                            If (Not (fieldInfo Is Nothing)) Then
                                ' The value is set through the editor, so it reaches the data the
                                ' same way a typed value would.
                                CtrlBase.Editor.EditValue = fieldInfo.FieldValue
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("SetRelationalKey: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Writes parent key values into every current row of a tabular page, one column per relation.
    ''' </summary>
    Private Sub SetRelationalKey(ByRef HeaderEditor As TabularBookXtraUserControl, ByVal PageInfo As CLS_IntegratorPage_Info, ParentKeys As List(Of ParentKeyFieldValue))
        Try
            If (HeaderEditor IsNot Nothing AndAlso PageInfo IsNot Nothing AndAlso Not (ParentKeys Is Nothing OrElse ParentKeys.Count <= 0)) Then
                ' Rows come from the grid's DataSource, which must be a DataTable. Deleted rows
                ' are left out by CurrentRows.
                Dim Rows() As DataRow = DirectCast(HeaderEditor.BookGridControl.DataSource, DataTable).Select("", "", DataViewRowState.CurrentRows)
                For Each oRow As DataRow In Rows
                    For Each oRelation As CLS_IntegratorPage_Info.CLS_FieldRelation_Info In PageInfo.FieldsRelations
                        Dim fieldInfo As ParentKeyFieldValue = ParentKeys.Find(Function(x) Not (String.IsNullOrWhiteSpace(x.FieldName)) AndAlso x.FieldName.Equals(oRelation.ParentFieldName, StringComparison.OrdinalIgnoreCase))
                        If (Not (fieldInfo Is Nothing)) Then
                            ' A relation whose parent field is not in the key list leaves that
                            ' column unchanged.
                            oRow.Item(oRelation.FieldName) = fieldInfo.FieldValue
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("SetRelationalKey: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Locks the editors of a book page's header fields that are the child side of a relation, so
    ''' the parent-supplied values cannot be edited.
    ''' </summary>
    Private Sub SetReadOnlyRelationalFields(ByRef BookCapture As CTRL_BookCapture, PageInfo As CLS_IntegratorPage_Info)
        Try
            If Not (BookCapture Is Nothing OrElse BookCapture.objDocumentUI Is Nothing OrElse BookCapture.objDocumentUI.HeaderPanel Is Nothing OrElse PageInfo Is Nothing) Then

                ' Only direct children of the header panel are checked. Compare the tabular
                ' version, which searches nested controls.
                For Each oCtrl As Control In BookCapture.objDocumentUI.HeaderPanel.Controls
                    Dim CtrlBase As CTRL_BASE = TryCast(oCtrl, CTRL_BASE)
                    If Not (CtrlBase Is Nothing OrElse CtrlBase.Field Is Nothing) Then
                        Dim Relation As CLS_IntegratorPage_Info.CLS_FieldRelation_Info = PageInfo.FieldsRelations.Find(Function(x) Not (String.IsNullOrWhiteSpace(x.FieldName)) AndAlso x.FieldName.Equals(CtrlBase.Field.FieldName, StringComparison.OrdinalIgnoreCase))
                        If Not (Relation Is Nothing) Then
                            CtrlBase.Editor.Properties.ReadOnly = True
                            CtrlBase.Editor.Enabled = False
                        End If
                    End If
                Next

            End If
        Catch ex As Exception
            Throw New Exception("SetReadOnlyRelationalFields")
        End Try
    End Sub

    ''' <summary>
    ''' Locks the relation fields of a tabular page's header form, searching nested controls for
    ''' each field name.
    ''' </summary>
    Private Sub SetReadOnlyRelationalFields(ByRef HeaderEditor As TabularBookXtraUserControl, ByVal PageInfo As CLS_IntegratorPage_Info)
        Try
            If (HeaderEditor IsNot Nothing AndAlso PageInfo IsNot Nothing) Then
                For Each oRelation As CLS_IntegratorPage_Info.CLS_FieldRelation_Info In PageInfo.FieldsRelations
                    ' A relation whose field has no control is skipped.
                    Dim CtrlBase As CTRL_BASE = FindControlByFieldName(HeaderEditor.BookHeaderXtraUserControl1, oRelation.FieldName)
                    If (CtrlBase IsNot Nothing) Then
                        CtrlBase.Editor.Properties.ReadOnly = True
                        CtrlBase.Editor.Enabled = False
                    End If
                Next
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("SetReadOnlyRelationalFields: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Depth-first search for the first CTRL_BASE whose field name matches exactly, case included.
    ''' Containers that are not CTRL_BASE are searched through.
    ''' </summary>
    Private Function FindControlByFieldName(ParentCtrl As Control, FieldName As String) As CTRL_BASE
        Try
            Dim result As CTRL_BASE = Nothing
            If Not (ParentCtrl Is Nothing OrElse ParentCtrl.Controls Is Nothing OrElse ParentCtrl.Controls.Count <= 0 OrElse String.IsNullOrWhiteSpace(FieldName)) Then
                For Each oCtrl As Control In ParentCtrl.Controls
                    Dim CtrlBase As CTRL_BASE = TryCast(oCtrl, CTRL_BASE)
                    If (CtrlBase Is Nothing) Then
                        ' A CTRL_BASE is a leaf here: its own children are not searched.
                        result = FindControlByFieldName(oCtrl, FieldName)
                    Else
                        If Not (CtrlBase.Field Is Nothing) AndAlso Not (String.IsNullOrWhiteSpace(CtrlBase.Field.FieldName)) AndAlso CtrlBase.Field.FieldName.Equals(FieldName) Then
                            result = CtrlBase
                        End If
                    End If
                    ' Stops at the first match, so a nested match wins over later siblings.
                    If Not (result Is Nothing) Then Exit For
                Next
            End If
            Return result
        Catch ex As Exception
            Throw New Exception(String.Format("FindControlByFieldName: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Value of a parent field in the general book's first header row, as text. A DBNull value
    ''' gives an empty string.
    ''' </summary>
    Private Function GetHeaderKeyValue(KeyFieldName As String) As String
        Try
            Return CtrL_BookCapture1.BookDataset.dtEnc(0).Item(KeyFieldName).ToString
        Catch ex As Exception
            Throw New Exception(String.Format("GetHeaderKeyValue: {0}", ex.Message))
        End Try
    End Function

#Region "Layout"


    ''' <summary>
    ''' Creates the tab group in the general book's layout once; later calls keep the existing
    ''' group.
    ''' </summary>
    Private Sub AddTabbedPages()
        If (TabbedPagesGroups Is Nothing) Then
            TabbedPagesGroups = CtrL_BookCapture1.GeneralLayoutControl.AddTabbedGroup
            TabbedPagesGroups.Name = "GeneralIntegratorPages"
            TabbedPagesGroups.Padding = New DevExpress.XtraLayout.Utils.Padding(0)
        End If
    End Sub

    ''' <summary>
    ''' Moves the general book's details group out of the layout root and into the tab group, so it
    ''' sits beside the integrator pages.
    ''' </summary>
    Private Sub MoveDetailsIntoTabbedPages()
        If (CtrL_BookCapture1.DetailsControlGroup IsNot Nothing) Then
            AddTabbedPages()
            ' The group is removed from the layout before it is added as a tab page.
            CtrL_BookCapture1.GeneralLayoutControl.Remove(CtrL_BookCapture1.DetailsControlGroup)
            TabbedPagesGroups.AddTabPage(CtrL_BookCapture1.DetailsControlGroup)
        End If
    End Sub

    Private Function CreatePage(PageInfo As CLS_IntegratorPage_Info) As IntegratorPage
        Dim page As New IntegratorPage
        page.Padding = New DevExpress.XtraLayout.Utils.Padding(0)
        page.Name = Funciones.RemoveSpecialCharacters(PageInfo.Name) & "Group"
        page.Text = PageInfo.Description
        page.AllowCustomizeChildren = False
        Return page
    End Function

    ''' <summary>
    ''' Wraps a control in a layout item with no padding. The item name is derived from Name, and
    ''' the control is given a name derived from Name when it has none.
    ''' </summary>
    Private Function GetLayoutItem(Editor As Control, Name As String, Description As String, TextVisible As Boolean) As LayoutControlItem
        If (Not (Editor Is Nothing) AndAlso String.IsNullOrWhiteSpace(Editor.Name)) Then Editor.Name = Funciones.RemoveSpecialCharacters(Name) & "Control"
        Dim Item As New LayoutControlItem
        Item.Control = Editor
        Item.Padding = New DevExpress.XtraLayout.Utils.Padding(0)
        Item.Name = Funciones.RemoveSpecialCharacters(Name) & "Item"
        Item.CustomizationFormText = Description
        Item.Text = Description
        Item.TextVisible = TextVisible
        Return Item
    End Function

    ''' <summary>
    ''' Builds the placeholder shown while a page editor loads: a large, light-gray, centered label
    ''' filling a plain panel, with no item caption.
    ''' </summary>
    Private Function GetLoadingItem(Name As String, Caption As String) As LayoutControlItem
        Dim Panel As New System.Windows.Forms.Panel()
        Dim Control As LabelControl = New LabelControl With {
            .Name = Funciones.RemoveSpecialCharacters(Name) & "panel",
            .Text = Caption,
            .Dock = DockStyle.Fill,
            .AutoSizeMode = LabelAutoSizeMode.None
        }
        With Control.Appearance
            .FontSizeDelta = 12
            .ForeColor = Color.LightGray
            .Options.UseFont = True
            .Options.UseForeColor = True
            .Options.UseTextOptions = True
            .TextOptions.HAlignment = HorzAlignment.Center
        End With
        Panel.Controls.Add(Control)
        Return GetLayoutItem(Panel, Name, "Panel de carga", False)
    End Function

    ''' <summary>
    ''' Se usa el TabbedPagesGroups generado y los PagesList para agregar los nuevos grupos
    ''' </summary>
    Private Sub AddNewPagesInlayout()
        ' After a saved layout is restored, puts back any configured page that the layout does not
        ' contain, at its position in PagesList. The tab selected before is kept.
        If (TabbedPagesGroups IsNot Nothing AndAlso PagesList IsNot Nothing AndAlso PagesList.Count > 0) Then
            ' Re-adds the tab group itself when the restored layout has no item with its name.
            If (CtrL_BookCapture1.GeneralLayoutControl.Items.FindByName(TabbedPagesGroups.Name) Is Nothing) Then
                CtrL_BookCapture1.GeneralLayoutControl.AddTabbedGroup(TabbedPagesGroups)
            End If
            Dim indexLG As Integer = 0
            Dim CurrentPage As LayoutGroup = TabbedPagesGroups.SelectedTabPage
            For Each oPageLayout As IntegratorPage In PagesList
                Try
                    If (oPageLayout.IntegratorPageInfo IsNot Nothing) Then
                        ' A page counts as present when the layout's item list holds that same
                        ' object.
                        Dim ItemsFound As List(Of BaseLayoutItem) = CtrL_BookCapture1.GeneralLayoutControl.Items.Where(Function(x) x.Equals(oPageLayout)).ToList()
                        If (ItemsFound Is Nothing OrElse ItemsFound.Count <= 0) Then
                            ' The index is clamped to the current tab count. For example, page
                            ' index 5 with only 3 tabs inserts at position 3, the end.
                            TabbedPagesGroups.InsertTabPage(Math.Max(0, Math.Min(TabbedPagesGroups.TabPages.Count, indexLG)), oPageLayout)
                        End If
                    End If
                Catch iex As Exception
                    ' No hace nada
                Finally
                    ' The index advances even when a page fails, so later pages keep their
                    ' intended positions.
                    indexLG = indexLG + 1
                End Try
            Next
            TabbedPagesGroups.SelectedTabPage = CurrentPage
        End If
    End Sub

    ''' <summary>
    ''' Removes groups and tab groups that hold no control, and returns how many were found.
    ''' </summary>
    Private Shared Function RemoveGroupsWithoutControls(LayoutControl As LayoutControl) As Integer
        Dim GroupsWithoutControls As New List(Of BaseLayoutItem)
        ' Empty items are collected first and removed afterwards, so the Items collection is not
        ' changed while it is being enumerated.
        For Each oBaseItem In LayoutControl.Items.Where(Function(x) x.IsGroup OrElse x.GetType = GetType(TabbedControlGroup))
            If (LayoutItemHasControls(oBaseItem) = False) Then
                GroupsWithoutControls.Add(oBaseItem)
            End If
        Next
        For Each oBaseItem In GroupsWithoutControls
            If (oBaseItem.IsGroup) Then
                Dim oItem As LayoutControlGroup = TryCast(oBaseItem, LayoutControlGroup)
                ' A tab page is detached from its tab group before it is removed from the layout.
                If (oItem.IsInTabbedGroup) Then
                    oItem.ParentTabbedGroup.RemoveTabPage(oBaseItem)
                End If
            End If
            LayoutControl.Remove(oBaseItem)
        Next
        Return GroupsWithoutControls.Count
    End Function

    ''' <summary>
    ''' Recursively decides whether a layout item holds a control. The type is compared exactly, so
    ''' any other or derived item type counts as empty.
    ''' </summary>
    Private Shared Function LayoutItemHasControls(BaseItem As BaseLayoutItem) As Boolean
        Dim ItemType As Type = BaseItem.GetType
        If (ItemType = GetType(TabbedControlGroup)) Then
            Dim oItem As TabbedControlGroup = TryCast(BaseItem, TabbedControlGroup)
            For Each child As LayoutControlGroup In oItem.TabPages
                If (LayoutItemHasControls(child)) Then Return True
            Next
        ElseIf (ItemType = GetType(LayoutControlGroup)) Then
            Dim oItem As LayoutControlGroup = TryCast(BaseItem, LayoutControlGroup)
            For Each child As BaseLayoutItem In oItem.Items
                If (LayoutItemHasControls(child)) Then Return True
            Next
        ElseIf (ItemType = GetType(LayoutControlItem)) Then
            Dim oItem As LayoutControlItem = TryCast(BaseItem, LayoutControlItem)
            If Not (oItem.Control Is Nothing) Then Return True
        ElseIf (ItemType = GetType(IntegratorPage)) Then
            Dim oItem As IntegratorPage = TryCast(BaseItem, IntegratorPage)
            If Not (oItem Is Nothing OrElse oItem.IntegratorPageInfo Is Nothing) Then Return True
        End If
        ' Reached by unknown types and by groups with no filled child. For example, a tab group
        ' whose tab pages are all empty returns False and is removed.
        Return False
    End Function

    ''' <summary>
    ''' Applies the saved layout for this form and integrator, then adds the pages it lacks and
    ''' prunes empty groups. Errors are shown rather than thrown.
    ''' </summary>
    Private Sub RestoreLayout()
        Try
            CtrL_BookCapture1.GeneralLayoutControl.BeginUpdate()
            CLS_ControlsLayouts.RestoreLayout(Me.ParentForm.Name, CtrL_BookCapture1.GeneralLayoutControl.Name, IntegratorKey, CtrL_BookCapture1.GeneralLayoutControl)
            ' Pages are added back before pruning, so a page missing from the saved layout is not
            ' pruned as an absent item.
            AddNewPagesInlayout()
            RemoveGroupsWithoutControls(CtrL_BookCapture1.GeneralLayoutControl)
        Catch ex As Exception
            MessageBox.Show(String.Format("RestoreLayout: {0}", ex.Message), "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Finally
            ' Ends the update in Finally, so a failed restore does not leave the layout frozen.
            CtrL_BookCapture1.GeneralLayoutControl.EndUpdate()
        End Try
    End Sub

#End Region

#End Region

End Class
End Namespace
