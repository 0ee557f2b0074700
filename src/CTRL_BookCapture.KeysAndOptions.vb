' Keyboard shortcuts, document-number lookup and toolbar actions for the book capture control all
' share one re-entrancy flag, bEnableEvents. Every handler that checks the flag clears it on entry
' and restores it in Finally. Events raised by its own work, such as focus changes and
' programmatic clicks, therefore skip the other guarded handlers, and where a nested handler must
' run, the flag is raised just around that call. The document number box drives loading: leaving
' it calls LoadDocument. The F4 help, advanced search and import dialogs put a number there and
' tab away, with the flag raised to trigger that load or cleared to skip it. Actions that hand the
' document to outside code, the optional process and reports, first require
' SaveDocumentToExecuteThisOption to succeed.
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.Funciones
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA.Classes

Imports LORVAVEX.MINETRA.CoreFoundation.Estuder
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects

Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.WinForms.Controls.Grid
Imports LORVAVEX.MINETRA.WinForms.eBook.Controls
Imports LORVAVEX.MINETRA.WinForms.eBook.Forms
Imports LORVAVEX.MINETRA.WinForms.eBook.Forms.Masters
Imports LORVAVEX.MINETRA.WinForms.eBook.Forms.Masters.Templates

Partial Public Class CTRL_BookCapture
    Inherits DevExpress.XtraEditors.XtraUserControl

#Region "Private declarations"

    ' if TRUE executes codes in events

    ' represents the book that is being captured

    ' represents all the fields of the detail

    ' represents the form to capture and access the notes of this book

    ' represents the filter to be applied in order to focus on one document

#End Region

    ''' <summary>
    ''' Executes actions depending on the pressed key
    ''' </summary>
    Private Sub EC110013_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' The whole shortcut map runs only while no other guarded handler is active, so a key
        ' pressed during a load or save is ignored.
        If bEnableEvents Then
            Try
                ' The flag stays cleared while the shortcut is handled, so the clicks below cannot
                ' cascade into further guarded handlers unless the flag is raised on purpose.
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor
                If (e.Control = True) AndAlso e.KeyCode = Keys.N Then
                    ' Crear nuevo documento
                    bEnableEvents = True
                    NewDocumentBarButtonItem.PerformClick()
                    bEnableEvents = False

                ElseIf (e.Control = True) AndAlso e.KeyCode = Keys.G Then
                    ' Ctrl+G saves, using the same raise-click-lower pattern so the save handler
                    ' is allowed to run.
                    bEnableEvents = True
                    SaveBarButtonItem.PerformClick()
                    bEnableEvents = False

                ElseIf (e.Control = True) AndAlso e.KeyCode = Keys.B Then
                    bEnableEvents = True
                    AdvancedSearchBarButtonItem.PerformClick()
                    bEnableEvents = False

                ElseIf (e.Control = True) AndAlso e.KeyCode = Keys.I Then
                    bEnableEvents = True
                    ImportDocumentBarButtonItem.PerformClick()
                    bEnableEvents = False

                ElseIf (e.Control = True) AndAlso e.KeyCode = Keys.A Then
                    ' Ctrl+A is bound to the key help dialog here, not to selecting text.
                    bEnableEvents = True
                    KeyHelpBarButtonItem.PerformClick()
                    bEnableEvents = False

                ElseIf (e.Control = True) AndAlso e.KeyCode = Keys.S Then
                    ' Ctrl+S exits the capture rather than saving; saving is Ctrl+G.
                    bEnableEvents = True
                    ExitBarButtonItem.PerformClick()
                    bEnableEvents = False

                ElseIf (e.Control = True) AndAlso e.KeyCode = Keys.R Then
                    bEnableEvents = True
                    ReportsBarButtonItem.PerformClick()
                    bEnableEvents = False

                ElseIf (e.Alt = True) And e.KeyCode = Keys.A Then
                    ' The Alt shortcuts for the shared toolbar are clicked without raising
                    ' bEnableEvents, so they run while the flag is still cleared.
                    XtraMinetraToolBar1.bbtnAgenda.PerformClick()

                ElseIf (e.Alt = True) And e.KeyCode = Keys.S Then
                    XtraMinetraToolBar1.bbtnCalculadora.PerformClick()

                ElseIf (e.Alt = True) And e.KeyCode = Keys.D Then
                    XtraMinetraToolBar1.bbtnContactos.PerformClick()

                ElseIf (e.Alt = True) And e.KeyCode = Keys.C Then
                    XtraMinetraToolBar1.bbtnCalendario.PerformClick()

                ElseIf (e.Alt = True) And e.KeyCode = Keys.P Then
                    XtraMinetraToolBar1.bbtnSoporte.PerformClick()

                ElseIf (e.Alt = True) And e.KeyCode = Keys.L Then
                    XtraMinetraToolBar1.bbtnPassword.PerformClick()

                ElseIf (e.Alt = True) And e.KeyCode = Keys.Z Then
                    ' Alt+Z is a second exit shortcut alongside Ctrl+S, and like it needs the flag
                    ' raised around the click.
                    bEnableEvents = True
                    ExitBarButtonItem.PerformClick()
                    bEnableEvents = False

                End If

            Catch ex As Exception

                ' Errors are reported and not rethrown; the Finally block still resets the cursor
                ' and the flag.
                MessageBox.Show("Error en la función EC110013_KeyDown(" + ex.TargetSite.Name + "): " + ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

            Finally
                Me.Cursor = Cursors.Default
                ' Restoring the flag here, after any branch or exception, is what re-enables every
                ' other guarded handler.
                bEnableEvents = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Fire the help (F4) for documents ID
    ''' </summary>
    Private Sub txtNumDoc_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtNumDoc.DoubleClick
        Dim bookFields As New CLS_Template_Field_Collection
        Dim help As CLS_PERFORMHELP
        Dim finalFilter As String = ""
        Dim tableInfo As CLS_TabEstInfo

        If bEnableEvents Then
            Try
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor

                ' The help grid always shows num_doc as its first column, under the header Folio;
                ' up to five more columns come from the header's base fields.
                tableInfo = New CLS_TabEstInfo
                With tableInfo
                    .Description = "Ayuda de Documentos"
                    .TableName = m_objBook.HeaderTableName
                    .Field1 = "num_doc"
                    .Header1 = "Folio"

                    If Not HeaderFields Is Nothing AndAlso HeaderFields.Count > 0 Then
                        bookFields = CLS_Template_Field_Collection.getBaseFields(HeaderFields)
                        If Not bookFields Is Nothing AndAlso bookFields.Count > 0 Then
                            ' iCont counts only non-null fields, so a Nothing entry leaves no gap.
                            ' Fields past the fifth fall through the Select and are not shown; for
                            ' example, seven base fields fill Field2 to Field6 with the first five
                            ' and drop the last two.
                            Dim iCont As Integer = 0
                            For Each tmplFld As CLS_Template_Fields In bookFields
                                If Not tmplFld Is Nothing Then
                                    Select Case iCont
                                        Case 0
                                            .Field2 = tmplFld.FieldName
                                            .Header2 = tmplFld.Description
                                        Case 1
                                            .Field3 = tmplFld.FieldName
                                            .Header3 = tmplFld.Description
                                        Case 2
                                            .Field4 = tmplFld.FieldName
                                            .Header4 = tmplFld.Description
                                        Case 3
                                            .Field5 = tmplFld.FieldName
                                            .Header5 = tmplFld.Description
                                        Case 4
                                            .Field6 = tmplFld.FieldName
                                            .Header6 = tmplFld.Description
                                    End Select
                                    iCont += 1
                                End If

                            Next
                        End If
                    End If

                    ' A predefined filter is wrapped in parentheses so its own OR terms cannot
                    ' bind to the clauses appended below. For example, 'a = 1 OR b = 2' becomes
                    ' '(a = 1 OR b = 2) AND num_doc > 0'; a blank filter adds nothing.
                    finalFilter = IIf(PredefinedFilter.Trim <> String.Empty, "(" + PredefinedFilter + ") AND ", "")

                    ' A user without Admin_CatalogosGenerales but with DocumentosLibro only sees
                    ' documents whose usuario column equals their login. Every other user sees all
                    ' documents with a positive number.
                    If (Not gUsuario.Permisos(EnumPermisos.Admin_CatalogosGenerales)) AndAlso (gUsuario.Permisos(EnumPermisos.DocumentosLibro)) Then
                        finalFilter += "usuario = '" & gUsuario.Login & "' and num_doc > 0"
                    Else
                        finalFilter += "num_doc > 0"
                    End If

                    ' txtNumDoc is handed to the help so a choice can land in it, and the check
                    ' below reads the box afterwards.
                    help = New LORVAVEX.MINETRA.WinForms.eBook.CLS_PERFORMHELP(txtNumDoc, tableInfo, False, finalFilter, 0)
                    help.PerformHelp()

                    ' Only a positive number counts as a choice. The flag is then raised around
                    ' ProcessTabKey, so focus leaving txtNumDoc fires txtNumDoc_Leave, which loads
                    ' that document; a blank or zero box leaves focus where it is.
                    If txtNumDoc.Text.Trim <> "" AndAlso IsNumeric(txtNumDoc.Text) AndAlso CInt(txtNumDoc.Text.Trim) > 0 Then
                        bEnableEvents = True
                        Me.ProcessTabKey(True)
                        bEnableEvents = False
                    End If

                End With

            Catch ex As Exception
                MessageBox.Show(String.Format("Error en la función txtNumDoc_DoubleClick({0}): {1}", ex.TargetSite.Name, ex.Message), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                Me.Cursor = Cursors.Default
                bEnableEvents = True
            End Try
        End If

    End Sub

    Private Sub txtNumDoc_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtNumDoc.KeyDown
        ' F4 reuses the double-click path. This handler needs no guard of its own because
        ' txtNumDoc_DoubleClick checks bEnableEvents.
        If e.KeyCode = Keys.F4 Then
            txtNumDoc_DoubleClick(sender, New EventArgs)
        End If
    End Sub

    Private Sub txtNumDoc_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtNumDoc.KeyPress
        If bEnableEvents Then
            Try
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor
                ' Only digits and control characters such as Backspace get through from typing;
                ' anything else is swallowed by setting Handled.
                If (Not Char.IsDigit(e.KeyChar) AndAlso Not Char.IsControl(e.KeyChar)) Then
                    e.Handled = True
                End If

            Catch ex As Exception

                MessageBox.Show("Error en la función txtNumDoc_KeyPress(" + ex.TargetSite.Name + "): " + ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

            Finally
                Me.Cursor = Cursors.Default
                bEnableEvents = True
            End Try
        End If
    End Sub

    Private Sub txtNumDoc_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNumDoc.Leave
        If bEnableEvents Then
            Try
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor

                ' Whenever the number box loses focus while the flag is raised, the document is
                ' loaded from its current text; code that moves focus away while the flag is
                ' cleared skips this load.
                LoadDocument()

            Catch ex As Exception
                MessageBox.Show(String.Format("txtNumDoc_Leave({0}): {1}", ex.TargetSite.Name, ex.Message), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                ' The progress bar item is hidden whether the load succeeded or threw.
                ProgressBarEditItem.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
                Me.Cursor = Cursors.Default
                bEnableEvents = True
            End Try
        End If
    End Sub

    Private Sub txtNumDoc_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNumDoc.Enter
        ' The hint appears each time the box gains focus; because this handler is not guarded, it
        ' also runs during programmatic focus changes.
        SetProgramMessage("<F4> para ayuda de documentos")
    End Sub

    Private Sub tsbNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NewDocumentBarButtonItem.ItemClick
        If bEnableEvents Then
            Try
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor

                NewDocument()

            Catch ex As Exception
                MessageBox.Show("Error en la función tsbNew_Click(" + ex.TargetSite.Name + "): " + ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                Me.Cursor = Cursors.Default
                bEnableEvents = True
            End Try
        End If
    End Sub

    Private Sub tsbInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles KeyHelpBarButtonItem.ItemClick
        If bEnableEvents Then
            Try
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor
                ' Using disposes the help dialog once it closes; the dialog receives its
                ' documentation address from UrlDocumentation.
                Using ea As New EA100020
                    ea.UrlDocumentation = UrlDocumentation
                    ea.ShowDialog()
                End Using

            Catch ex As Exception

                MessageBox.Show("Error en la función tsbInfo_Click(" + ex.TargetSite.Name + "): " + ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

            Finally
                Me.Cursor = Cursors.Default
                bEnableEvents = True
            End Try
        End If
    End Sub

    Private Sub tsbOptionalProcess_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OptionalProcessBarButtonItem.ItemClick
        If bEnableEvents Then
            Try
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor

                ' Nothing runs unless a book is loaded and it has a non-blank optional process
                ' path.
                If Not m_objBook Is Nothing AndAlso Not String.IsNullOrEmpty(m_objBook.OptionalProcess.Trim) Then

                    ' The document must be saved first; if that fails, nothing is launched and
                    ' this handler shows no message.
                    If SaveDocumentToExecuteThisOption() Then

                        ' The document number goes to parseParametros only when it is a nonzero
                        ' number, otherwise 0 is passed; for example, '42' passes '42', while a
                        ' blank box or '0' passes 0.
                        Dim Optional_Parameters As String = parseParametros(m_objBook.OptionalParameters, IIf(txtNumDoc.Text.Trim <> "" AndAlso IsNumeric(txtNumDoc.Text.Trim) AndAlso CInt(txtNumDoc.Text.Trim) <> 0, txtNumDoc.Text, 0))
                        Dim Optional_Process As String = m_objBook.OptionalProcess + " " + Optional_Parameters

                        ' The existence check and the launch use the trimmed path, while the
                        ' logged text uses the untrimmed path followed by the parameters.
                        Dim fileExist As New System.IO.FileInfo(m_objBook.OptionalProcess.Trim)
                        If Not fileExist.Exists Then
                            System.Windows.Forms.MessageBox.Show("El proceso especificado no se encuentra", "Alerta", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation)
                        Else

                            ' The launch is logged before the process starts. The executable path and
                            ' its parameters go apart, so a path with spaces stays whole. Nothing waits
                            ' for the process.
                            BitacoraBAL.PushBitacora(gUsuario.ID, CLS_BitacoraInfo.eType.eBookCaptura, String.Format("eBookCaptura: Book [{0}] Se manda a ejecutar el proceso [{1}].", m_objBook.Name, Optional_Process))
                            Process.Start(m_objBook.OptionalProcess.Trim, Optional_Parameters)

                        End If

                    End If

                Else
                    MessageBox.Show("Este book no tiene configurado ningún proceso opcional.")
                End If

            Catch ex As Exception

                MessageBox.Show("Error en la función tsbOptionalProcess_Click(" + ex.TargetSite.Name + "): " + ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

            Finally
                Me.Cursor = Cursors.Default
                bEnableEvents = True
            End Try
        End If
    End Sub

    Private Sub tsbFormulations_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FormulationsBarButtonItem.ItemClick
        If bEnableEvents Then
            Try
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor
                Using ffr As New xEBC400011
                    ' The dialog receives the header and detail fields together, joined with the
                    ' collection's + operator.
                    ffr.Fields = HeaderFields + FieldsDET
                    ffr.ShowDialog()
                End Using

            Catch ex As Exception

                MessageBox.Show("Error en la función txtValue_Leave(" + ex.TargetSite.Name + "): " + ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                Me.Cursor = Cursors.Default
                bEnableEvents = True
            End Try
        End If
    End Sub

    Private Sub tsbNotes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NotesBarButtonItem.ItemClick
        If bEnableEvents Then
            Try
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor

                ' The notes form is kept in frmNotes and reused; a new one is built only the first
                ' time or after the last one closed with Cancel. A form closed any other way is
                ' shown again as it was, tied to the document number it was built with, even if
                ' txtNumDoc has changed since.
                If frmNotes Is Nothing OrElse frmNotes.DialogResult = Windows.Forms.DialogResult.Cancel Then

                    ' the data object name of the notes form it`s the name of the main table of this book
                    If txtNumDoc.Text.Trim <> "" AndAlso IsNumeric(txtNumDoc.Text.Trim) Then
                        ' The notes are keyed by the book's header table name plus the document
                        ' number.
                        frmNotes = New LORVAVEX.MINETRA.WinForms.eBook.Forms.xEBN180021(m_objBook.HeaderTableName, CInt(txtNumDoc.Text.Trim()))
                    Else
                        ' A blank or non-numeric number box opens the notes for document 0.
                        frmNotes = New LORVAVEX.MINETRA.WinForms.eBook.Forms.xEBN180021(m_objBook.HeaderTableName, 0)
                    End If

                End If

                ' A form shown with ShowDialog is hidden, not disposed, when it closes, which is
                ' what lets the same instance be shown again.
                frmNotes.ShowDialog()

            Catch ex As Exception

                MessageBox.Show(String.Format("Error en la función tsbNotes_Click({0}): {1}", ex.TargetSite.Name, ex.Message), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                Me.Cursor = Cursors.Default
                bEnableEvents = True
            End Try
        End If
    End Sub

    Private Sub tsbReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ReportsBarButtonItem.ItemClick
        Dim reportId As Integer = 0

        If bEnableEvents Then
            Try
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor

                ' Here, focus out on txtNumDoc, in order to prevent a problem of document ID is changed after click the Report and Notes buttons
                PanelControl1.Focus()

                ' Either report field being non-blank is enough to enter; when both are blank the
                ' information message below is shown.
                If Not m_objBook Is Nothing AndAlso (m_objBook.Report1.Trim <> "" OrElse m_objBook.Report2.Trim <> "") Then

                    ' The user is asked only when both report ids are positive numbers; a
                    ' non-numeric or zero id drops to the single-report branches. For example,
                    ' Report1 '5' with Report2 '0' runs report 5 without asking.
                    If m_objBook.Report1.Trim <> "" AndAlso IsNumeric(m_objBook.Report1) AndAlso CInt(m_objBook.Report1) > 0 AndAlso m_objBook.Report2 <> "" AndAlso IsNumeric(m_objBook.Report2) AndAlso CInt(m_objBook.Report2) > 0 Then
                        ' We have a problem, we have two reports for this eBook; we should ask to the user, which report execute

                        ' Prepare a temporal DataTable
                        Dim tblReports As DataTable
                        ' A two-row Id/Report table feeds the F4 picker, with the report names
                        ' looked up through the report BAL.
                        tblReports = New DataTable("Reports")
                        tblReports.Columns.Add("Id", GetType(Integer))
                        tblReports.Columns.Add("Report", GetType(String))

                        ' Instance the report BAL
                        Dim reportBAL As New CLS_ReportBAL
                        Dim dr As DataRow
                        dr = tblReports.NewRow
                        dr("Id") = m_objBook.Report1
                        dr("Report") = reportBAL.GetReportName(CInt(m_objBook.Report1))
                        tblReports.Rows.Add(dr)
                        dr = tblReports.NewRow
                        dr("Id") = m_objBook.Report2
                        dr("Report") = reportBAL.GetReportName(CInt(m_objBook.Report2))
                        tblReports.Rows.Add(dr)

                        Dim drResult As DataRow
                        drResult = LORVAVEX.PROCNASA.Funciones.ayudaF4x_(tblReports, "", "Reportes Disponibles", "Id", "Id", "Report", "Reporte", "", "", "", "")
                        ' When the picker returns Nothing, reportId stays 0, so neither the save
                        ' nor the report runs.
                        If Not drResult Is Nothing Then
                            reportId = CInt(drResult("id"))
                        End If

                    ElseIf m_objBook.Report1.Trim <> "" AndAlso IsNumeric(m_objBook.Report1) AndAlso CInt(m_objBook.Report1) > 0 Then
                        ' Only the first report was configured
                        reportId = m_objBook.Report1.Trim

                    ElseIf m_objBook.Report2.Trim <> "" AndAlso IsNumeric(m_objBook.Report2) AndAlso CInt(m_objBook.Report2) > 0 Then
                        ' Only the second report was configured
                        reportId = m_objBook.Report2.Trim
                    End If

                    ' AndAlso puts the save after the id check, so the document is saved only when
                    ' a report will actually run.
                    If reportId > 0 AndAlso SaveDocumentToExecuteThisOption() Then
                        ' Now, we can continue executing the report
                        SetProgramMessage("Ejecutando el reporte...")

                        Dim clsReportUI As New LORVAVEX.MINETRA.WinForms.eBook.CLS_Report

                        Dim listParameters As New ArrayList
                        ' The report gets a single parameter: the document number text as it
                        ' stands in the box.
                        listParameters.Add(txtNumDoc.Text.Trim)

                        clsReportUI.PerformReport(reportId, listParameters, 0)

                    End If

                    ' This runs whether or not a report was executed, handing the current number
                    ' box text to the document object.
                    m_BookDoc.SetNumDocto(txtNumDoc.Text)

                Else
                    MessageBox.Show("No existe un reporte configurado para este book.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

            Catch ex As Exception

                MessageBox.Show("Error en la función tsbReport_Click(" + ex.TargetSite.Name + "): " + ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

            Finally
                ' The status message set for the report is cleared on every exit path.
                SetProgramMessage("")
                Me.Cursor = Cursors.Default
                bEnableEvents = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Realiza una búsqueda avanzada sobre el book que se está capturando
    ''' apoyados por el diseñador, en caso de éxito en la búsqueda s se carga el
    ''' documento seleccionado por el usuario
    ''' </summary>
    Private Sub tsbAdvancedSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AdvancedSearchBarButtonItem.ItemClick
        If bEnableEvents Then
            Try
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor

                Using ffr As New xEBB140017
                    With ffr
                        ' The search fields are the book's fixed 'E' fields plus the header
                        ' fields, ordered by tab index.
                        .Fields = CLS_Template_Field_Collection.SortFieldsByTabIndex(
                                    New CLS_Book().GetFixedFields("E") +
                                    HeaderFields)
                        .PredefinedFilter = PredefinedFilter
                        .Book = m_objBook
                        .ShowDialog(Me)

                        ' Only an OK close with a positive document number goes on; any other
                        ' result leaves the number box untouched.
                        If .DialogResult = DialogResult.OK AndAlso .SelectedDocument > 0 Then
                            ' mostrar el nuevo número de documento
                            txtNumDoc.Text = .SelectedDocument

                            ' Raising the flag before focusing and tabbing out lets
                            ' txtNumDoc_Leave fire and load the selected document.
                            bEnableEvents = True
                            ' aplique evento de cambio de su cabecera
                            txtNumDoc.Focus()
                            Me.ProcessTabKey(True)
                            bEnableEvents = False
                        End If
                    End With
                End Using

            Catch ex As Exception

                MessageBox.Show("Error en la función tsbAdvancedSearch_Click(" + ex.TargetSite.Name + "): " + ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

            Finally
                Me.Cursor = Cursors.Default
                bEnableEvents = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Imports a document from another book
    ''' </summary>
    Private Sub tsbImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ImportDocumentBarButtonItem.ItemClick
        If bEnableEvents Then
            Try
                bEnableEvents = False
                Me.Cursor = Cursors.WaitCursor


                Using findBook As New EB140016

                With findBook
                    ' Unlike the advanced search, these fields are not sorted by tab index.
                    .Fields = New CLS_Book().GetFixedFields("E") + HeaderFields
                    .PredefinedFilter = PredefinedFilter
                    .Book = m_objBook

                    ' Adjust to request of the system analyst
                    ' Allow the import docto of a different book
                    .AllowImport = True

                    .ShowDialog()
                    If .DialogResult = DialogResult.OK AndAlso .SelectedDocument > 0 Then

                        ' The import goes ahead only if the dialog's book combo has a data source
                        ' and its selected item is exactly a CLS_BookInfo; otherwise the OK result
                        ' is ignored.
                        If .tscBooks.ComboBox.DataSource IsNot Nothing _
                            AndAlso .tscBooks.ComboBox.SelectedItem IsNot Nothing _
                            AndAlso GetType(CLS_BookInfo).Equals(.tscBooks.ComboBox.SelectedItem.GetType) Then

                            ' The attempt is logged before the import, so a failed import still
                            ' leaves a log entry.
                            BitacoraBAL.PushBitacora(gUsuario.ID, CLS_BitacoraInfo.eType.eBookCaptura,
                                                     String.Format("eBookCaptura: Book [{0}] Intenta la importación del " +
                                                                   "documento [{1}]", m_objBook.Name,
                                                                   .SelectedDocument))

                            ' Set focus on the capture of this release
                            txtNumDoc.Focus()
                            ' The flag is still cleared here, so tabbing out of txtNumDoc does not
                            ' fire txtNumDoc_Leave and LoadDocument does not run over the import.
                            Me.ProcessTabKey(True)

                            Dim bookId As Integer = CType(.tscBooks.ComboBox.SelectedItem, CLS_BookInfo).Id

                            ' The document is copied from the chosen book and number, and its link
                            ' references are cleared afterwards.
                            m_BookDoc.ImportDocument(bookId, .SelectedDocument)
                            objDocumentUI.ClearLinkReferences()

                        End If

                    End If


                End With
                End Using

                ' borrar el contenido de la captura después de seleccionar el documento que sería importado 
                If txtNumDoc.Text.Trim.Trim <> "" Then
                    ' This runs after the dialog closes whatever its result, so a cancelled import
                    ' also empties a non-blank number box and hides picEdit.
                    txtNumDoc.Text = ""
                    picEdit.Visible = False
                End If

            Catch ex As Exception
                MessageBox.Show("Error en la función tsbImport_Click(" + ex.TargetSite.Name + "): " + ex.Message,
                                "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

            Finally
                Me.Cursor = Cursors.Default
                bEnableEvents = True
            End Try
        End If
    End Sub


End Class
