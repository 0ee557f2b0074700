' Handles the toolbar of a book capture screen and the setup steps that load a book, its tables,
' detail grids and template pages. Every toolbar handler uses bEnableEvents as a re-entrancy
' guard: it returns at once while the flag is False, clears it for the duration of the work and
' restores it in Finally. Setup runs as a chain through shared fields: LoadSessionVariables fills
' the ids, LoadBookConfig loads m_objBook and m_Template, getTableSchema builds m_BookDoc from
' that book, and createTableStyle binds grids to m_BookDoc.dtDet. Any setup step that finds
' missing configuration warns the user and closes the parent form.
Imports DevExpress.XtraBars
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
Imports LORVAVEX.PROCNASA.EventArguments
Imports LORVAVEX.MINETRA.WinForms.eBook.Forms

Partial Public Class CTRL_BookCapture : Inherits DevExpress.XtraEditors.XtraUserControl

#Region "Declaracion de Variables"

#End Region


#Region "Eventos Click de los botones del Toolbar"

    Private Sub tsbDelete_Click(sender As Object, e As EventArgs) Handles DeleteDocumentBarButtonItem.ItemClick

        ' Returns while another guarded handler is still running, so a second click during a long
        ' operation is ignored instead of overlapping it.
        If Not bEnableEvents Then Exit Sub

        Try

            bEnableEvents = False
            Cursor = Cursors.WaitCursor
            ' Nothing happens unless a document number is typed and its header row is loaded; with
            ' an empty header table the click is silently ignored.
            If txtNumDoc.Text.Trim <> "" AndAlso m_BookDoc IsNot Nothing AndAlso m_BookDoc.dtEnc IsNot Nothing AndAlso m_BookDoc.dtEnc.Rows.Count > 0 Then
                ' A result above zero means the current user may change this document; zero or
                ' less takes the ownership warning branch below.
                If m_BookDoc.ValidateDocumentforModification > 0 Then
                    If MessageBox.Show("¿Confirma que desea eliminar este documento?", "Pregunta", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                        ' OrElse short-circuits, so the second confirmation is shown only when
                        ' another document references this one through a help lookup.
                        If Not m_BookDoc.DocumentisUsedbyAnother OrElse MessageBox.Show("Existen otros documentos que están haciendo referencia a este mediante una ayuda, ¿Desea eliminar de todos modos?", "Pregunta", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                            Try
                                ' The attempt is logged before Delete runs, so the log keeps the
                                ' entry even when the delete throws.
                                BitacoraBAL.PushBitacora(LORVAVEX.PROCNASA.GLOBAL.gUsuario.ID, CLS_BitacoraInfo.eType.Operation, String.Format("eBookCaptura: Book [{0}] Intenta el borrado del documento [{1}]", m_objBook.Name, txtNumDoc.Text))

                                m_BookDoc.Delete()

                                MessageBox.Show("Documento eliminado correctamente", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)

                                ' The form and the number box are reset only after a successful
                                ' delete; on failure the inner Catch reports it and the document
                                ' stays on screen.
                                ClearForm()
                                txtNumDoc.Text = ""
                                txtNumDoc.Focus()
                            Catch ex As Exception
                                MessageBox.Show("Ocurrió un problema por lo cual el documento no puede ser eliminado: " & ex.Message, "Importante", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            End Try
                        End If
                    End If
                Else
                    MessageBox.Show("El documento pertenece a otra persona y no puede ser alterado", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            End If
        Catch ex As Exception
            ' Catches failures outside the delete itself, such as in the validation calls, and
            ' names the failing method through TargetSite.
            MessageBox.Show("Error en la función tsbDelete_Click(" & ex.TargetSite.Name & "): " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor = Cursors.Default
            bEnableEvents = True
        End Try
    End Sub

    Private Sub tsbTaskList_Click(sender As Object, e As EventArgs) Handles TaskListsBarButtonItem.ItemClick

        If Not bEnableEvents Then Exit Sub

        Try

            bEnableEvents = False
            Cursor = Cursors.WaitCursor
            ' The cursor and the disabled guard stay in place until the task lists finish, then
            ' Finally restores both even on error.
            ExecuteTaskLists()

        Catch ex As Exception
            MessageBox.Show("Error en la función tsbTaskList_Click(" & ex.TargetSite.Name & "): " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor = Cursors.Default
            bEnableEvents = True
        End Try
    End Sub

    Private Sub tsbSave_Click(sender As Object, e As EventArgs) Handles SaveBarButtonItem.ItemClick

        If Not bEnableEvents Then Exit Sub

        ' Starts as True and is cleared by every path that did not produce a saved document;
        ' Finally reads it to decide whether to close the screen.
        Dim bValid = True
        Try

            bEnableEvents = False
            Cursor = Cursors.WaitCursor

            ProgressBarEditItem.EditValue = RepositoryItemProgressBar1.Minimum
            ProgressBarEditItem.Visibility = BarItemVisibility.Always
            ' Moves focus off the current editor and onto the panel so any value still being typed
            ' is applied before fields are calculated and validated.
            ProcessTabKey(True)
            PanelControl1.Focus()

            SetProgramMessage("Realizando los cálculos previos...")
            If objDocumentUI IsNot Nothing Then objDocumentUI.CalculateFields()

            PerformStep()

            If formIsValid() Then
                If objDocumentUI IsNot Nothing Then

                    If txtNumDoc.Text.Trim <> "" Then
                        ' Only an existing document, one with a number, needs the ownership check;
                        ' a new document skips it.
                        If m_BookDoc.ValidateDocumentforModification() <= 0 Then
                            MessageBox.Show("El documento pertenece a otra persona y no puede ser alterado. Favor de revisar el permiso TODOS LOS DOCUMENTOS " &
                                            "con su administrador.",
                                            "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            bValid = False
                            Exit Sub
                        End If
                    End If

                    ' Only a top-level book saves here; a child book skips SaveDocument and
                    ' Finally closes it with an OK result.
                    If m_BookParent = 0 Then
                        'Guardamos los Datos Capturados
                        Call SaveDocument(True)
                        ' SaveDocument reports through m_SavedDocument, so a save that ran but
                        ' saved nothing still leaves bValid False.
                        bValid = m_SavedDocument
                    End If


                End If
            Else
                bValid = False
            End If

        Catch ex As Exception
            bValid = False
            MessageBox.Show($"tsbSave_Click: {ex.Message}", "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Finally
            ' Each bar item is checked for Nothing because Finally also runs after failures that
            ' may happen while the control is being torn down.
            If ProgressBarEditItem IsNot Nothing Then ProgressBarEditItem.EditValue = RepositoryItemProgressBar1.Maximum
            If ProgressBarEditItem IsNot Nothing Then ProgressBarEditItem.Visibility = BarItemVisibility.Never
            If ProgramMessageBarStaticItem IsNot Nothing Then ProgramMessageBarStaticItem.Caption = ""
            Cursor = Cursors.Default
            bEnableEvents = True
            ' Finally also runs after the Exit Sub on the ownership check, after a caught exception
            ' and after a save that saved nothing. bValid is False in those cases, so a
            ' one-document screen stays open. Child books (m_BookParent > 0) always close here,
            ' because they skip SaveDocument above.
            If m_BookParent > 0 OrElse (m_OneDocument AndAlso bValid) Then
                m_SavedDocument = True
                If FormParent IsNot Nothing Then FormParent.DialogResult = DialogResult.OK
                CloseParentForm()
            End If
        End Try
    End Sub

    Private Sub LoadDetailFromExcelToolStripButton_Click(sender As Object, e As EventArgs) Handles ExportDetailToExcelBarButtonItem.ItemClick

        If Not bEnableEvents Then Exit Sub

        bEnableEvents = False
        Cursor = Cursors.WaitCursor

        Try
            SetProgramMessage("Exportando el detalle...")
            ' A new GUID in "N" format gives 32 hex digits, so each export writes its own file in
            ' the temp folder and never reuses an earlier one.
            TempDetailFileName = IO.Path.Combine(IO.Path.GetTempPath(), "eBookDetalle_" & Guid.NewGuid().ToString("N") & ".xlsx")
            dgvDetail.ExportDetailToTempFile(TempDetailFileName)
            Try
                ' Opens the workbook with whatever program the desktop associates with .xlsx
                ' files.
                Process.Start(TempDetailFileName)
            Catch ex As System.ComponentModel.Win32Exception
                ' No program for spreadsheets on this desktop: the file waits to be edited elsewhere, the user is told where.
                MessageBox.Show("No hay un programa para abrir hojas de cálculo. El detalle se exportó al archivo " & TempDetailFileName & ".",
                                "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Try
            ' Import is enabled only once a file has been exported, because import reads back the
            ' path kept in TempDetailFileName.
            ImportDetailFromExcelBarButtonItem.Enabled = True
        Catch ex As Exception
            MessageBox.Show($"LoadDetailFromExcelToolStripButton_Click: {ex.Message}")
        Finally
            SetProgramMessage("")
            bEnableEvents = True
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub ImportDetailFromExcelToolStripButton_Click(sender As Object, e As EventArgs) Handles ImportDetailFromExcelBarButtonItem.ItemClick

        If Not bEnableEvents Then Exit Sub

        bEnableEvents = False
        Cursor = Cursors.WaitCursor

        Try
            If Not String.IsNullOrEmpty(TempDetailFileName) Then
                ' The path is cleared and import disabled only when the import reports success, so
                ' a failed import can be retried on the same file.
                If dgvDetail.ImportDetailDataFromTempExcel(TempDetailFileName) Then
                    ImportDetailFromExcelBarButtonItem.Enabled = False
                    TempDetailFileName = ""
                End If
            End If
        Catch ex As Exception
            MessageBox.Show($"ImportDetailFromExcelToolStripButton_Click: {ex.Message}")
        Finally
            SetProgramMessage("")
            bEnableEvents = True
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub NavigateRowsBarButtonItem_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles NavigateRowsBarButtonItem.ItemClick

        If Not bEnableEvents Then Exit Sub

        bEnableEvents = False
        Cursor = Cursors.WaitCursor

        Try
            ' The row navigator opens for the current book; its result is a document number, with
            ' zero or less meaning nothing was chosen.
            Using frm = New xEBB170010 With {
                    .BookId = m_BookId
                    }
                If frm.ShowDialog(Me) = DialogResult.OK Then
                    If frm.SelectedDocument > 0 Then
                        txtNumDoc.Focus()
                        txtNumDoc.Text = frm.SelectedDocument
                        ' The guard is reopened before the tab move, so any handler guarded by it
                        ' that the focus change raises is not skipped while loading the chosen
                        ' document.
                        bEnableEvents = True
                        ProcessTabKey(True)
                    End If
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show($"LoadDataBarButtonItem_ItemClick: {ex.Message}")
        Finally
            SetProgramMessage("")
            bEnableEvents = True
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub ExportDocumentBarButtonItem_ItemClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraBars.ItemClickEventArgs) Handles ExportDocumentBarButtonItem.ItemClick

        If Not bEnableEvents Then Exit Sub

        bEnableEvents = False

        Try
            SetProgramMessage("Exportando el documento...")

            ' The same loaded-document precondition as delete; otherwise the user is asked to
            ' select a document first.
            If txtNumDoc.Text.Trim <> String.Empty AndAlso m_BookDoc IsNot Nothing AndAlso
                    m_BookDoc.dtEnc IsNot Nothing AndAlso m_BookDoc.dtEnc.Rows.Count > 0 Then

                BitacoraBAL.PushBitacora(LORVAVEX.PROCNASA.GLOBAL.gUsuario.ID, CLS_BitacoraInfo.eType.Operation, String.Format("eBookCaptura: Book [{0}] Intenta exportar el documento [{1}]", m_objBook.Name, txtNumDoc.Text))

                ' CInt on a non-numeric number box throws here and the outer Catch shows the
                ' message; this handler does not set the wait cursor, but Finally still resets it.
                Using frm As New xEBP190010 With {
                    .SourceBookId = BookId,
                    .DocumentId = CInt(txtNumDoc.Text.Trim),
                    .BookDocument = m_BookDoc
                }
                    ' The screen is cleared only when the dialog ends with OK and also asks for it
                    ' through ClearScreen.
                    If frm.ShowDialog(Me) = DialogResult.OK AndAlso frm.ClearScreen Then
                        ClearForm()
                        txtNumDoc.Text = ""
                        txtNumDoc.Enabled = True
                        txtNumDoc.Focus()
                    End If
                End Using

            Else
                MessageBox.Show("Primero debe seleccionar un documento a exportar.")
                txtNumDoc.Focus()
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            SetProgramMessage("")
            Cursor = Cursors.Default
            bEnableEvents = True
        End Try
    End Sub

    Private Sub SignDocBarButtonItem_ItemClick(sender As Object, e As ItemClickEventArgs) Handles SignDocBarButtonItem.ItemClick
        If Not bEnableEvents Then Exit Sub
        bEnableEvents = False
        Try
            ' Val reads the leading number and returns 0 for text without one, so "12abc" signs
            ' document 12 while "abc" does nothing.
            If Val(txtNumDoc.Text.Trim) > 0 Then
                SignDocumment()
                MessageBox.Show("Proceso terminado exitosamente", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            bEnableEvents = True
        End Try
    End Sub

#End Region

#Region "Funciones Utilizadas"

    ''' <summary>
    ''' Forwards messages raised by other components to the status bar; its signature matches an
    ''' event carrying CLS_MessageEventArgs.
    ''' </summary>
    Public Sub ControlMessaging(ByVal sender As Object, ByVal e As CLS_MessageEventArgs)
        SetProgramMessage(e.Message)
    End Sub

    Protected Overridable Sub LoadSessionVariables()

        Try
            ' With no session id every value stays as it was set before this call.
            If SessionId > 0 Then

                Dim sesObj As New CoreFoundation.eBook.BusinessLayer.CLS_SESS_VARS(SessionId)

                ' A session object reporting id 0 means the session was not found, so no variable
                ' is read.
                If sesObj.getSessionId = 0 Then Exit Sub

                Dim bDelete As Boolean

                ' Keys with the module prefix are per module: a ModuleName of "X." reads
                ' "X.BOOK_ID".
                Dim sVar As String = sesObj.getVar(String.Format("{0}BOOK_ID", ModuleName), bDelete)
                ' An empty value leaves the property unchanged; a non-numeric value makes CInt
                ' throw, the Catch shows it, and the remaining variables are not read.
                If sVar.Length > 0 Then BookId = CInt(sVar)

                sVar = sesObj.getVar("BOOK.VIEW_ID", bDelete)
                If sVar.Length > 0 Then TemplateId = CInt(sVar)

                sVar = sesObj.getVar(String.Format("{0}DOC_NUMBER", ModuleName), bDelete)
                If sVar.Length > 0 Then
                    ' A document number passed by the session restricts the screen to that one
                    ' document.
                    DocumentNumber = CInt(sVar)
                    OnlyOneDocument = True
                End If

                sVar = sesObj.getVar("BOOK.FILTER_ID", bDelete)
                ' IsNumeric guards CInt here, so a bad filter id is ignored instead of aborting
                ' the load.
                If sVar.Length > 0 AndAlso IsNumeric(sVar) AndAlso CInt(sVar) > 0 Then
                    FilterId = CInt(sVar)
                End If

                m_FilterParams = New ArrayList(10)

                ' Capacity is 10, so the loop reads keys "BOOK.FILTER_PARM01" to
                ' "BOOK.FILTER_PARM10"; empty values are skipped, so with PARM02 empty and PARM03
                ' set, PARM03's value lands at index 1.
                For i As Integer = 0 To m_FilterParams.Capacity - 1 Step 1
                    sVar = sesObj.getVar("BOOK.FILTER_PARM" & Format(i + 1, "00"), bDelete)
                    If sVar.Length > 0 Then m_FilterParams.Add(sVar)
                Next

            End If
        Catch ex As Exception
            MessageBox.Show("LoadSessionVariables: " & ex.Message)
        End Try
    End Sub

    Protected Overridable Sub LoadBookConfig()
        Try
            SetProgramMessage("Cargando la configuración principal del Book...")

            If m_BookId > 0 Then
                Dim bcBAL As New CLS_Book
                ' Needs m_BookId from the session or the caller; a book id that is not found comes
                ' back as an object with Id zero, handled by the Else below.
                m_objBook = bcBAL.GetBook(m_BookId)
                With m_objBook

                    If .Id > 0 Then

                        ' Uses the description for the caption when it is not blank, otherwise the
                        ' name; both are trimmed and upper-cased.
                        Me.Text = $"CAPTURA DE {IIf(.Description.Trim <> "", .Description.Trim.ToUpper, .Name.Trim.ToUpper)}"

                        ' A template id already set, for example from the session view id, takes
                        ' precedence over the book's default template.
                        If m_TemplateId <= 0 Then m_TemplateId = .TemplateId

                        m_Template = New BusinessLayer.CLS_Template(m_TemplateId)

                        ' Each button is enabled only when the book configures what it runs: a
                        ' report name, an optional process or a task list id above zero.
                        ReportsBarButtonItem.Enabled = Not String.IsNullOrEmpty(.Report1) OrElse Not String.IsNullOrEmpty(.Report2)

                        OptionalProcessBarButtonItem.Enabled = Not String.IsNullOrEmpty(.OptionalProcess)

                        TaskListsBarButtonItem.Enabled = .TaskList1 > 0 OrElse .TaskList2 > 0

                        If m_objBook.isMonthlyBook Then
                            Using dia = New frm_Fecha
                                With dia
                                    .ShowDialog()
                                    ' Monthly books keep separate tables per period, so the header
                                    ' and detail table names are built from "dbENC" or "dbDET",
                                    ' the chosen month padded to two digits (March gives "03"),
                                    ' characters of the year and the book id.
                                    m_objBook.HeaderTableName = "dbENC" & Format(.dtpDate.Value.Month, "0#") & .dtpDate.Value.Year.ToString.ToCharArray(2, 2) & CStr(m_BookId)
                                    m_objBook.DetailTableName = "dbDET" & Format(.dtpDate.Value.Month, "0#") & .dtpDate.Value.Year.ToString.ToCharArray(2, 2) & CStr(m_BookId)
                                End With
                            End Using
                        End If

                        ' Created after the monthly table names are set, so it receives the final
                        ' book configuration.
                        objCRM = New BusinessLayer.CLS_CRM(m_objBook)

                        ' Progress Bar
                        If ProgressBarEditItem.EditValue IsNot Nothing Then ProgressBarEditItem.EditValue += 1

                    Else
                        MessageBox.Show("No encuentro la configuración del book " & m_BookId, "Importante", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        CloseParentForm()
                    End If
                End With
            Else
                MessageBox.Show("No recibí el id del book a capturar.",
                                "Importante", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                CloseParentForm()
            End If
        Catch ex As Exception
            MessageBox.Show($"LoadBookConfig({ex.TargetSite.Name}): {ex.Message}", "Error",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Protected Overridable Sub getTableSchema()

        Try
            SetProgramMessage("Cargando la configuración principal del Book...")

            If m_objBook IsNot Nothing Then

                With m_objBook

                    If .HeaderTableName IsNot Nothing AndAlso .HeaderTableName.Trim <> "" AndAlso
                        .DetailTableName IsNot Nothing AndAlso .DetailTableName.Trim <> "" Then

                        ' Depends on LoadBookConfig having set m_objBook, including the monthly
                        ' table names, before this runs.
                        m_BookDoc = New BusinessLayer.CLS_Book_Document(m_objBook)
                        ' Passes the parent book to the document object; zero is a top-level book,
                        ' which is the case tsbSave_Click saves directly.
                        m_BookDoc.ParentBook = m_BookParent

                        With m_BookDoc

                            ' Both header and detail structures must have columns; otherwise the
                            ' screen cannot be built and the parent form is closed.
                            If .dtEnc IsNot Nothing AndAlso .dtEnc.Columns.Count > 0 AndAlso
                            .dtDet IsNot Nothing AndAlso .dtDet.Columns.Count > 0 Then

                                If ProgressBarEditItem.EditValue IsNot Nothing Then ProgressBarEditItem.EditValue += 1
                            Else
                                MessageBox.Show("No pude obtener la estructura de la tablas del book.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                CloseParentForm()
                            End If
                        End With
                    Else
                        MessageBox.Show("No tengo la información de tablas de este book en dbMaestra.", "Importante", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        CloseParentForm()
                    End If
                End With
            Else
                MessageBox.Show("No tengo referencia al objeto Book.", "Importante", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                CloseParentForm()
            End If
        Catch ex As Exception
            MessageBox.Show($"EC110013.getTableSchema(): {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Protected Overridable Sub createTableStyle()

        Try
            SetProgramMessage("Cargando el estilo...")

            ' A new grid is created on each call and bound to m_BookDoc.dtDet, so getTableSchema
            ' must have run first or the Catch reports the failure.
            dgvDetail = New CLS_EBOOKCAPTURA_DATAGRIDVIEW
            dgvDetail.Name = "BookDetailsDataGridView"
            With dgvDetail
                ' Columns are not generated from the data table, so only the columns the grid
                ' itself defines are shown.
                .AutoGenerateColumns = False
                .DataSource = m_BookDoc.dtDet
            End With

            Dim dtSumatorias = New DataTable
            With m_BookDoc
                ' Only columns whose type is exactly Double get a total column; a detail with Qty
                ' (Double), Name (String) and Amount (Double) yields totals for Qty and Amount
                ' only.
                For Each dc As DataColumn In .dtDet.Columns
                    If GetType(Double).Equals(dc.DataType) Then
                        dtSumatorias.Columns.Add(dc.ColumnName, GetType(Double))
                    End If
                Next
            End With

            ' The totals table holds exactly one row, the single line of sums shown below the
            ' detail.
            dtSumatorias.Rows.Add(dtSumatorias.NewRow)

            With dgvSummatories
                .AutoGenerateColumns = False
                .DataSource = dtSumatorias
            End With

            PerformStep()

        Catch ex As Exception
            MessageBox.Show($"EC110013.createTableStyle({ex.TargetSite.Name}): {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Protected Overridable Sub CreateTabPages()

        Dim tbpDate As DevExpress.XtraTab.XtraTabPage

        Try
            SetProgramMessage("Cargando la configuración de la plantilla...")

            ' The template is loaded again from m_TemplateId, which LoadBookConfig already
            ' resolved from the session or the book.
            m_Template = New BusinessLayer.CLS_Template(m_TemplateId)

            ' A template with a parent overrides the caption set from the book with the template's
            ' own description.
            If m_Template.ParentTemplate > 0 Then
                Me.Text = "CAPTURA DE " & m_Template.Description.Trim.ToUpper
            End If

            SetProgramMessage("Cargando las páginas de la plantilla...")

            Dim lstPages As List(Of CLS_TemplateHeaderPageInfo) = m_Template.Pages

            If lstPages IsNot Nothing AndAlso lstPages.Count > 0 Then
                ' With a single page no tab control is built and the header stays in the general
                ' layout; tabs appear only for two or more pages.
                If lstPages.Count > 1 Then

                    ' Shows the control before the tab control is added to the layout.
                    Show()

                    tbpPrincipal = New DevExpress.XtraTab.XtraTabPage With {
                        .Text = "Principal"
                    }
                    tbpPrincipal.AutoScroll = True

                    'Reviso que el control esté agregado: 2020.03.10
                    tbcEncabezado = New DevExpress.XtraTab.XtraTabControl With {
                        .Dock = DockStyle.Fill,
                        .TabStop = False,
                        .ShowToolTips = True,
                        .Font = New Font("Arial", 8.25!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
                    }

                    tbcEncabezado.TabPages.Add(tbpPrincipal)
                    GeneralLayoutControl.Controls.Add(tbcEncabezado)

                    For Each oPage As CLS_TemplateHeaderPageInfo In lstPages
                        With oPage
                            If Not oPage Is Nothing Then
                                ' The page with order 0 renames the existing "Principal" tab
                                ' instead of adding one; every other page adds a tab in list
                                ' order.
                                If .Order = 0 Then
                                    tbpPrincipal.Text = .Name
                                Else
                                    tbpDate = New DevExpress.XtraTab.XtraTabPage()
                                    tbpDate.Text = .Name
                                    tbpDate.Tooltip = .Description
                                    tbpDate.AutoScroll = True
                                    tbcEncabezado.TabPages.Add(tbpDate)
                                End If
                            End If
                        End With
                    Next

                End If
            End If

            ' Progress Bar
            If ProgressBarEditItem.EditValue IsNot Nothing Then ProgressBarEditItem.EditValue += 1

        Catch ex As Exception
            MessageBox.Show($"EC110013.CreateTabPages({ex.TargetSite.Name}): {ex.Message}", "Error",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

End Class
