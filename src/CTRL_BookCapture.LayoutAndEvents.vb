' Builds the capture screen's layout from template field settings and runs the book's configured
' special events. LoadControls reads the header and detail field definitions and creates one
' layout group per template page, placed in tabs when there are several. It also fills the detail
' grid and a totals grid that mirrors its columns. InitDocument then shows the control, may load a
' document and sets the toolbar for the current mode. FindDocument clears the form, queries by
' number and fires the selection-changed event. The Fire methods look up handlers in
' BookSpecialEvents, which LoadBookSpecialEvents fills, so they fire nothing while it is unset or
' empty.
#Region "Imports"
Imports DevExpress.XtraEditors
Imports DevExpress.Utils
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Data
Imports System.Drawing.Printing
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraVerticalGrid.Rows
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraLayout
Imports DevExpress.XtraBars
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.[GLOBAL]
#End Region

Partial Public Class CTRL_BookCapture
    Inherits DevExpress.XtraEditors.XtraUserControl

#Region "Procedures"

    ''' <summary>
    ''' Builds the whole input layout: header controls grouped by template page, then the detail
    ''' grid and its totals grid. Progress is reported through SetProgramMessage and PerformStep.
    ''' Any error is rethrown with a prefix, and the layout update is always closed in Finally.
    ''' </summary>
    Private Sub LoadControls()
        Try
            Dim listPages As List(Of CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_TemplateHeaderPageInfo) = m_Template.Pages
            ' A template with no pages gets one default page. It is added only to this local list,
            ' and its Order keeps its default value, so only header fields whose PageIndex equals
            ' that value appear on it.
            If listPages Is Nothing Then listPages = New List(Of CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_TemplateHeaderPageInfo)
            If listPages.Count <= 0 Then
                'Se le creara una pagina por default al control
                Dim newPage As New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_TemplateHeaderPageInfo()
                With newPage
                    .Name = "Principal"
                    .Description = "Pagina default para encabezado."
                    .TemplateId = m_Template.Id
                End With
                listPages.Add(newPage)
            End If


            ' Layout changes are batched between these calls and the EndUpdate/ResumeLayout in
            ' Finally, so the many additions do not re-layout one by one.
            GeneralLayoutControl.SuspendLayout()
            GeneralLayoutControl.BeginUpdate()

            SetProgramMessage("Obteniendo la configuración de campos de encabezado...")
            ' Header fields already assigned are kept and only re-sorted below, while detail
            ' fields are always fetched again.
            If HeaderFields Is Nothing Then
                HeaderFields = CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection.getTemplateFields(m_TemplateId, "E")
            End If
            PerformStep()

            SetProgramMessage("Obteniendo la configuración de campos de detalle...")
            FieldsDET = CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection.getTemplateFields(m_TemplateId, "D")
            PerformStep()


            SetProgramMessage("Ordenando los campos para captura...")
            ' Sorting by tab index makes the order in which items are added to each page group
            ' match the capture order.
            HeaderFields = CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection.SortFieldsByTabIndex(HeaderFields)
            FieldsDET = CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection.SortFieldsByTabIndex(FieldsDET)


            ' Header coordinates are snapped to this grid: X to multiples of 100 and Y to
            ' multiples of 10.
            Dim GridGap As Integer = 100                            'Tamaño de la retícula
            Dim LineGap As Integer = 10

            ' A tabbed group is used only with two or more pages, and an existing one is reused.
            ' With a single page, the page group is added straight to GeneralLayoutControlGroup
            ' further down.
            If listPages IsNot Nothing AndAlso listPages.Count > 1 Then
                If TabbedPagesGroups Is Nothing Then
                    TabbedPagesGroups = New TabbedControlGroup()
                    TabbedPagesGroups.Name = "GeneralBookPages"
                    TabbedPagesGroups.Padding = New DevExpress.XtraLayout.Utils.Padding(10)
                End If
            End If

            ' Rebuilt on each load so that it holds exactly the page groups created in this pass,
            ' in page order.
            m_HeaderControlGroups = New List(Of LayoutControlGroup)()

            For Each page As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_TemplateHeaderPageInfo In listPages
                Dim newPageGroup As New LayoutControlGroup()

                Try
                    ' BeginInit is paired with the EndInit in Finally, so the group leaves init
                    ' mode even if building its items fails.
                    newPageGroup.BeginInit()

                    With newPageGroup
                        .Name = "GeneralHeaderGroup" & page.Name
                        .Text = page.Name
                        .OptionsToolTip.AllowHtmlString = DevExpress.Utils.DefaultBoolean.False
                        .OptionsToolTip.ToolTipTitle = page.Name
                        .Padding = New DevExpress.XtraLayout.Utils.Padding(10)
                        If Not String.IsNullOrWhiteSpace(page.Description) Then
                            .OptionsToolTip.ToolTip = String.Format("{0}<br><b>Northwind</b>", page.Description.Trim())
                        End If
                    End With


                    Dim controlsItems As New List(Of BaseLayoutItem)()

                    For Each row As CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields In HeaderFields
                        'Verificamos que el indice de pagina del control sea el mismo que el que estamos ejecutando
                        If row.PageIndex <> page.Order Then
                            Continue For
                        End If

                        ' A field is skipped unless the header table has a column with its name,
                        ' because the control is later bound to that table.
                        If row IsNot Nothing AndAlso m_BookDoc.dtEnc.Columns.Contains(row.FieldName) Then

                            ' Math.Round uses banker's rounding: 149/100 = 1.49 rounds to 1,
                            ' giving 100, and 250/100 = 2.5 rounds to 2, giving 200. For Y, 27/10
                            ' = 2.7 rounds to 3, giving 30. The snapped values are written back
                            ' into the field object.
                            row.Coord_X = CInt(Math.Round(row.Coord_X / GridGap) * GridGap) 'Esto es para minimizar Bug del DevExpress
                            row.Coord_Y = CInt(Math.Round(row.Coord_Y / LineGap) * LineGap)
                            Dim tmpControl As CTRL_BASE = Nothing

                            'Validacion de campo que desplegara el control 
                            Select Case row.FieldType.Trim.ToUpper
                                Case "CLAVE"
                                    tmpControl = New CTRL_CLAVE(row, Me.objDocumentUI)
                                Case "TEXTO"
                                    If row.MultiLine Then
                                        tmpControl = New CTRL_MEMO(row, Me.objDocumentUI)
                                    Else
                                        tmpControl = New CTRL_TEXTO(row, Me.objDocumentUI)
                                    End If
                                Case "NUMERO"
                                    tmpControl = New CTRL_NUMERO(row, Me.objDocumentUI)
                                Case "FECHA"
                                    tmpControl = New CTRL_FECHA(row, Me.objDocumentUI)
                                Case "SINO"
                                    tmpControl = New CTRL_CheckBox(row, Me.objDocumentUI)
                                Case "ARCHIVO"
                                    tmpControl = New CTRL_FILE(row, Me.objDocumentUI)
                            End Select

                            If tmpControl IsNot Nothing Then
                                ' The control is loaded before it is wrapped in CTRL_FIELDBASE,
                                ' which supplies the layout item for it.
                                tmpControl.CtrlBaseLoad()
                                Dim tmpLayout As New CTRL_FIELDBASE(tmpControl)
                                tmpLayout.Name = String.Format("{0}FieldBaseControl", row.FieldName)
                                Me.objDocumentUI.HeaderPanel.Controls.Add(tmpControl)

                                ' Hidden fields still get a control that is added to the header
                                ' panel, bound and subscribed to messages. Only their layout item
                                ' is left out of the page.
                                If Not row.Hide Then
                                    controlsItems.Add(tmpLayout.GetLayoutItem())
                                End If

                                With tmpControl
                                    .Book = Me.m_objBook
                                    ' Binding to dtEnc ties the control to the header row that
                                    ' FindDocument and ClearForm fill and empty.
                                    .BindTable(Me.m_BookDoc.dtEnc)
                                End With

                                AddHandler tmpControl.My_Message, AddressOf Me.ControlMessaging
                            End If
                        End If
                    Next

                    ' Complementary items for the same page order are appended after the field
                    ' items.
                    controlsItems.AddRange(LoadComplementaryControls(page.Order))

                    newPageGroup.AddRange(controlsItems.ToArray())
                Finally
                    newPageGroup.EndInit()
                End Try

                ' Each page becomes a tab when the tabbed group exists, otherwise a plain group
                ' under the root.
                If TabbedPagesGroups IsNot Nothing Then
                    TabbedPagesGroups.AddTabPage(newPageGroup)
                Else
                    GeneralLayoutControlGroup.AddGroup(newPageGroup)
                End If
                m_HeaderControlGroups.Add(newPageGroup)
            Next

            If TabbedPagesGroups IsNot Nothing Then
                ' Selects the first tab, which is the first entry of listPages.
                If TabbedPagesGroups.TabPages.Count > 0 Then TabbedPagesGroups.SelectedTabPageIndex = 0
                GeneralLayoutControlGroup.AddTabbedGroup(TabbedPagesGroups)
            End If


            SetProgramMessage("Cargando campos de Detalle...")

            'Creamos el objeto de las columnas de la sumatoria
            Dim ban_sumatorias As Boolean = False
            ' The splitter, the details group and both grids are set up only when the template
            ' defines detail fields. Otherwise m_DetailsControlGroup stays as it was, which
            ' matters for the check further down.
            If FieldsDET IsNot Nothing AndAlso FieldsDET.Count > 0 Then
                GeneralLayoutControlGroup.AddItem(New SplitterItem With {.Name = "GeneralSplitter"})
                m_DetailsControlGroup = GeneralLayoutControlGroup.AddGroup("Detalles")
                m_DetailsControlGroup.Name = "GeneralDetailsGroup"
                m_DetailsControlGroup.Padding = New DevExpress.XtraLayout.Utils.Padding(0)
                With dgvDetail
                    .Fields = FieldsDET
                    .DocumentUI = objDocumentUI
                    .BookId = m_objBook.Id
                    ' Fields, DocumentUI and BookId are assigned before LoadColumns builds columns
                    ' from dtDet.
                    .LoadColumns(m_BookDoc.dtDet)
                End With

                AddHandler dgvDetail.MyControlMessaging, AddressOf ControlMessaging
                m_DetailsControlGroup.AddItem(GetLayoutItem(dgvDetail, "Tabla de detalles", False))

                ' The totals grid gets one column per detail column, except IDDET, with matching
                ' visibility, format, data property and width so the two grids line up.
                With dgvSummatories
                    For Each col As DataGridViewColumn In dgvDetail.Columns
                        If col.DataPropertyName.Trim.ToUpper = "IDDET" Then Continue For
                        Dim tmpColumn As New DataGridViewTextBoxColumn
                        ' The exact-type comparison means only columns whose type is exactly
                        ' CLS_FieldTextBoxColumn, holding a NUMERO field marked totalizable, keep
                        ' their header text. Every other column gets a blank header.
                        If GetType(CLS_FieldTextBoxColumn).Equals(col.GetType()) AndAlso DirectCast(col, CLS_FieldTextBoxColumn).Field.FieldType.Trim.ToUpper = "NUMERO" AndAlso DirectCast(col, CLS_FieldTextBoxColumn).Field.isTotalizable Then
                            tmpColumn.HeaderText = col.HeaderText
                            ban_sumatorias = True
                        Else
                            tmpColumn.HeaderText = ""
                        End If
                        tmpColumn.Visible = col.Visible
                        tmpColumn.DefaultCellStyle.Format = col.DefaultCellStyle.Format
                        tmpColumn.DataPropertyName = col.DataPropertyName
                        tmpColumn.Width = col.Width

                        .Columns.Add(tmpColumn)
                    Next
                    ' The totals grid is shown only if at least one column qualified as a total.
                    .Visible = ban_sumatorias
                End With
            End If

            PerformStep()

            'Validamos si existe configuración de columnas del detalle, para habilitar o no la importación de detalle
            'de excel.
            ImportDetailFromExcelBarButtonItem.Enabled = False

            If m_DetailsControlGroup IsNot Nothing Then
                m_DetailsControlGroup.AddItem(GetLayoutItem(dgvSummatories, "Tabla de sumatorias", False))
            End If
            ' Export to Excel is disabled when there are no detail fields; otherwise its current
            ' state is left unchanged.
            If FieldsDET Is Nothing OrElse Not FieldsDET.Count > 0 Then
                ExportDetailToExcelBarButtonItem.Enabled = False
            End If

        Catch ex As Exception
            Throw New Exception(String.Format("LoadHeaderControls: {0}", ex.Message))
        Finally
            GeneralLayoutControl.EndUpdate()
            GeneralLayoutControl.ResumeLayout()
        End Try
    End Sub

    ''' <summary>
    ''' Shows the control and focuses the number box, then loads a document when there is a parent
    ''' book, a preset number or one-document mode. It adjusts the toolbar for that mode and shows
    ''' the sign button only if the book has signing cycles. Errors are shown in a message box, not
    ''' rethrown.
    ''' </summary>
    Private Sub InitDocument()
        Try

            Me.Show()
            Me.txtNumDoc.Focus()

            If m_num_doc > 0 Then
                Me.SetProgramMessage("Buscando documento...")
                ' Puts the preset number in the box so that the loaded document number is visible.
                Me.txtNumDoc.Text = CStr(m_num_doc)
            End If

            If m_BookParent > 0 OrElse m_num_doc > 0 OrElse m_OneDocument Then LoadDocument()


            ' With a parent book or in one-document mode, the user cannot search, import, create
            ' or move to other documents, or type another number.
            If m_BookParent > 0 OrElse m_OneDocument Then
                AdvancedSearchBarButtonItem.Visibility = BarItemVisibility.Never
                ImportDocumentBarButtonItem.Visibility = BarItemVisibility.Never
                NewDocumentBarButtonItem.Visibility = BarItemVisibility.Never

                ' Delete stays visible only when a specific document number was given.
                If m_num_doc = 0 Then DeleteDocumentBarButtonItem.Visibility = BarItemVisibility.Never
                NavigateRowsBarButtonItem.Visibility = BarItemVisibility.Never
                txtNumDoc.Enabled = False

                ' Read-only mode also disables saving and deleting, and locks both the detail grid
                ' and the header fields.
                If Me.[ReadOnly] Then
                    SaveBarButtonItem.Enabled = False
                    DeleteDocumentBarButtonItem.Enabled = False
                    objDocumentUI.ChangeDetailGridReadOnlyProperty(True)
                    objDocumentUI.ChangeHeaderFieldsReadOnlyProperty(True)
                End If

            End If

            Dim ciclofirmasBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_CicloDeFirmasBAL
            Dim dt_ciclosfirmas As DataTable = ciclofirmasBAL.GetCiclosByBookId(m_BookId)

            ' Hidden by default and shown only when the signing-cycle query returns at least one
            ' row. A Nothing result keeps it hidden.
            SignDocBarButtonItem.Visibility = BarItemVisibility.Never
            If dt_ciclosfirmas IsNot Nothing AndAlso dt_ciclosfirmas.Rows.Count > 0 Then
                SignDocBarButtonItem.Visibility = BarItemVisibility.Always
            End If

            Me.PerformStep()

        Catch ex As Exception
            MessageBox.Show("Error en la función EC110013.InitDocument: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Builds PredefinedFilter from the template filter and its parameters only when a filter id is
    ''' set and no filter text exists yet. An existing filter is never overwritten.
    ''' </summary>
    Private Sub LoadFilter()
        Try
            If m_FilterId > 0 AndAlso Me.PredefinedFilter.Trim() = "" Then
                PredefinedFilter = CLS_PERFORMFILTERS.GetTemplateFilterString(m_FilterId, m_FilterParams, True)
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("EC110013.LoadFilter: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Loads every special-event entry for this book into BookSpecialEvents, which the lookup
    ''' methods below search.
    ''' </summary>
    Private Sub LoadBookSpecialEvents()
        Try
            'Sentencia para obtener toda la configuración de eventos especiales
            Dim bookSpecialEventInfo As New CoreFoundation.eBook.EntityObjects.InternalBooks.BookSpecialEventInfo()
            bookSpecialEventInfo.BookId = m_objBook.Id
            BookSpecialEvents = CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_BookSpecialEvent.FindBy(bookSpecialEventInfo)


        Catch ex As Exception
            MessageBox.Show(String.Format("LoadBookSpecialEvents: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Returns the delegate name of the first entry with this event type and a non-empty delegate
    ''' name. It returns an empty string when nothing matches, the list is unset, or an error
    ''' occurs.
    ''' </summary>
    Private Function GetDelegateNameForEvent(EventType As CoreFoundation.eBook.EntityObjects.InternalBooks.BookSpecialEventInfo.eEventType) As String
        Try
            'Esta funcion regresa el nombre del delegado al que hay que llamar cuando se produzca 
            'un evento especial
            Dim delegateFound As String = ""

            If BookSpecialEvents IsNot Nothing Then
                For Each _bookevent As CoreFoundation.eBook.EntityObjects.InternalBooks.BookSpecialEventInfo In BookSpecialEvents
                    If _bookevent IsNot Nothing AndAlso _bookevent.EventTypeId = EventType AndAlso Not String.IsNullOrEmpty(_bookevent.xBookDelegateName) Then
                        delegateFound = _bookevent.xBookDelegateName
                        Exit For
                    End If
                Next
            End If
            Return delegateFound
        Catch ex As Exception
            MessageBox.Show(String.Format("GetDelegateNameForEvent: {0}", ex.Message))
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Uses the same matching rule as GetDelegateNameForEvent, so whenever that method finds a
    ''' name, this returns the same entry with its parameters. With no match it returns a new empty
    ''' entry, and on an error it returns Nothing.
    ''' </summary>
    Private Function GetEventHandler(EventType As CoreFoundation.eBook.EntityObjects.InternalBooks.BookSpecialEventInfo.eEventType) As CoreFoundation.eBook.EntityObjects.InternalBooks.BookSpecialEventInfo
        Try
            Dim bookEvent As New CoreFoundation.eBook.EntityObjects.InternalBooks.BookSpecialEventInfo
            If BookSpecialEvents IsNot Nothing Then
                For Each _bookevent As CoreFoundation.eBook.EntityObjects.InternalBooks.BookSpecialEventInfo In BookSpecialEvents
                    If _bookevent IsNot Nothing AndAlso _bookevent.EventTypeId = EventType AndAlso Not String.IsNullOrEmpty(_bookevent.xBookDelegateName) Then
                        bookEvent = _bookevent
                        Exit For
                    End If
                Next
            End If
            Return bookEvent
        Catch ex As Exception
            MessageBox.Show(String.Format("GetDelegateNameForEvent: {0}", ex.Message))
        End Try
        Return Nothing
    End Function

    Private Sub FireDocumentSelectionChanged()
        Try
            'Esta funcion ejecuta el evento para cuando hay una selección de documentos
            Dim delegateName As String = GetDelegateNameForEvent(CoreFoundation.eBook.EntityObjects.InternalBooks.BookSpecialEventInfo.eEventType.eb_SelectionChanged)
            Dim _bookevent As CoreFoundation.eBook.EntityObjects.InternalBooks.BookSpecialEventInfo = GetEventHandler(CoreFoundation.eBook.EntityObjects.InternalBooks.BookSpecialEventInfo.eEventType.eb_SelectionChanged)
            ' The handler runs only when a delegate name was found, using the form's parent and
            ' the entry's in and out parameters. Failures are shown, not propagated.
            If Not String.IsNullOrEmpty(delegateName) Then xBook.BookEventHandlers.ExecuteHandler(FormParent, delegateName, _bookevent.InParameters, _bookevent.OutParameters)
        Catch ex As Exception
            MessageBox.Show(String.Format("FireDocumentSelectionChanged: {0}", ex.Message))
        End Try
    End Sub

    Private Sub FireAfterDocumentIsSaved()
        Try
            Dim delegateName As String = GetDelegateNameForEvent(CoreFoundation.eBook.EntityObjects.InternalBooks.BookSpecialEventInfo.eEventType.eb_AfterDocumentIsSaved)
            Dim _bookevent As CoreFoundation.eBook.EntityObjects.InternalBooks.BookSpecialEventInfo = GetEventHandler(CoreFoundation.eBook.EntityObjects.InternalBooks.BookSpecialEventInfo.eEventType.eb_AfterDocumentIsSaved)
            If Not String.IsNullOrEmpty(delegateName) Then xBook.BookEventHandlers.ExecuteHandler(FormParent, delegateName, _bookevent.InParameters, _bookevent.OutParameters)
        Catch ex As Exception
            MessageBox.Show(String.Format("FireAfterDocumentIsSaved: {0}", ex.Message))
        End Try
    End Sub

    Private Sub FireNewDocumentCreating()
        Try
            Dim delegateName As String = GetDelegateNameForEvent(CoreFoundation.eBook.EntityObjects.InternalBooks.BookSpecialEventInfo.eEventType.eb_OnBeforeNewDocumentsActivated)
            Dim _bookevent As CoreFoundation.eBook.EntityObjects.InternalBooks.BookSpecialEventInfo = GetEventHandler(CoreFoundation.eBook.EntityObjects.InternalBooks.BookSpecialEventInfo.eEventType.eb_OnBeforeNewDocumentsActivated)
            If Not String.IsNullOrEmpty(delegateName) Then xBook.BookEventHandlers.ExecuteHandler(FormParent, delegateName, _bookevent.InParameters, _bookevent.OutParameters)
        Catch ex As Exception
            MessageBox.Show(String.Format("FireNewDocumentCreating: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Gives a handler the chance to veto a save. It returns the handler's result, or True when
    ''' none is configured. There is no Try here, so handler errors reach the caller.
    ''' </summary>
    Private Function FireBeforeSavingDocument() As Boolean
        Dim delegateName As String = GetDelegateNameForEvent(CoreFoundation.eBook.EntityObjects.InternalBooks.BookSpecialEventInfo.eEventType.evento19_BeforeSavingDocument)
        Dim _bookevent As CoreFoundation.eBook.EntityObjects.InternalBooks.BookSpecialEventInfo = GetEventHandler(CoreFoundation.eBook.EntityObjects.InternalBooks.BookSpecialEventInfo.eEventType.evento19_BeforeSavingDocument)
        If Not String.IsNullOrEmpty(delegateName) Then
            Return xBook.BookEventHandlers.ExecuteHandler(FormParent, delegateName, _bookevent.InParameters, _bookevent.OutParameters)
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Empties the header and detail tables and commits, leaving them with no pending changes. It
    ''' also clears the UI controls, hides the edit marker and drops the notes form. PerformStep in
    ''' Finally advances progress even after an error.
    ''' </summary>
    Private Sub ClearForm()
        Me.SetProgramMessage("Limpiando Controles...")
        Try
            If Me.m_BookDoc IsNot Nothing Then
                With Me.m_BookDoc
                    If .dtEnc IsNot Nothing Then
                        .dtEnc.Clear()
                        .dtEnc.AcceptChanges()
                    End If
                    If .dtDet IsNot Nothing Then
                        .dtDet.Clear()
                        .dtDet.AcceptChanges()
                    End If
                End With
            End If
            If Me.objDocumentUI IsNot Nothing Then Me.objDocumentUI.ClearControls()
            Me.picEdit.Visible = False
            Me.frmNotes = Nothing

        Catch ex As Exception
            MessageBox.Show("Error en la función EC110013.InitForm(" & ex.TargetSite.Name & "): " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Me.PerformStep()
        End Try
    End Sub


    ''' <summary>
    ''' Loads the document with this number into the form and fires the selection-changed event when
    ''' it is found. A number of zero or less only shows a message.
    ''' </summary>
    Private Sub FindDocument(ByVal DocumentNumber As Integer)
        Me.SetProgramMessage("Obteniendo datos del documento...")
        Try
            If DocumentNumber > 0 Then

                ' Clearing first means a failed search leaves the form empty, not showing the
                ' previous document.
                Me.ClearForm()

                ' Any predefined filter is wrapped in parentheses and ANDed with the rest, so its
                ' own OR terms cannot widen the result.
                Dim sqlFilter As String = IIf(PredefinedFilter.Trim() <> String.Empty, "(" & PredefinedFilter & ") AND ", "")
                ' Users with document rights but without general catalog admin rights only see
                ' their own rows. Quotes in the login are doubled: with predefined filter estado =
                ' 1 and login ab'c, the result is (estado = 1) AND usuario = 'ab''c' and num_doc >
                ' 0.
                If Not gUsuario.Permisos(EnumPermisos.Admin_CatalogosGenerales) AndAlso gUsuario.Permisos(EnumPermisos.DocumentosLibro) Then
                    sqlFilter &= String.Format("usuario = '{0}' and num_doc > 0", Replace(gUsuario.Login, "'", "''"))
                Else
                    sqlFilter &= "num_doc > 0"
                End If

                Me.m_BookDoc.SetNumDocto(DocumentNumber, sqlFilter)
                If Me.m_BookDoc.dtEnc IsNot Nothing AndAlso Me.m_BookDoc.dtEnc.Rows.Count > 0 Then
                    Me.picEdit.Visible = True
                    ' The displayed number is set only when both NUM_DOC and CVE_ENC hold values.
                    If Not IsDBNull(Me.m_BookDoc.dtEnc.Rows(0)("NUM_DOC")) AndAlso Not IsDBNull(Me.m_BookDoc.dtEnc.Rows(0)("CVE_ENC")) Then
                        Me.objDocumentUI.SetDocumentNumber(Me.m_BookDoc.dtEnc)
                    End If
                    ' The folio is passed on only if the column exists and is not null.
                    If Me.m_BookDoc.dtEnc.Columns.Contains("folio") AndAlso Not IsDBNull(Me.m_BookDoc.dtEnc.Rows(0)("folio")) Then
                        Me.objCRM.setNumDocto(CInt(Me.m_BookDoc.dtEnc.Rows(0)("folio")))
                    End If

                    Me.FireDocumentSelectionChanged()

                    ' Exit Sub still runs the Finally block, so the message bar is cleared and
                    ' progress advances on every path.
                    Exit Sub
                Else
                    MessageBox.Show("El documento seleccionado no existe", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Me.txtNumDoc.Focus()
                End If

            Else
                MessageBox.Show("No recibí el número de documento.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

        Catch ex As Exception
            MessageBox.Show(String.Format("EC110013.FindDocument: {0}", ex.Message))
        Finally

            Me.ProgramMessageBarStaticItem.Caption = ""
            Me.PerformStep()
        End Try

    End Sub

#End Region

End Class
