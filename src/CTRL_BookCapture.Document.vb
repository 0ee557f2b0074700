Imports EstuderEO = LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects

''' <summary>The document's life in the capture control: load, new, save and validation.</summary>
Partial Public Class CTRL_BookCapture

    ''' <summary>Advances the progress bar by one step, never past its Maximum.</summary>
    Private Sub PerformStep()
        Try
            If ProgressBarEditItem Is Nothing Then Exit Sub
            Dim max As Integer = If(RepositoryItemProgressBar1 IsNot Nothing, RepositoryItemProgressBar1.Maximum, 100)
            Dim current As Integer = 0
            If ProgressBarEditItem.EditValue IsNot Nothing AndAlso IsNumeric(ProgressBarEditItem.EditValue) Then current = CInt(ProgressBarEditItem.EditValue)
            ProgressBarEditItem.EditValue = Math.Min(max, current + 1)
        Catch ex As Exception
            Trace.WriteLine("PerformStep: " & ex.Message)
        End Try
    End Sub

    ''' <summary>The keys that EC110013_KeyDown answers.</summary>
    Private Shared ReadOnly CommandKeys As Keys() = {Keys.N, Keys.G, Keys.B, Keys.I, Keys.A, Keys.S, Keys.R}.Select(Function(k) k Or Keys.Control).
        Concat({Keys.A, Keys.S, Keys.D, Keys.C, Keys.P, Keys.L, Keys.Z}.Select(Function(k) k Or Keys.Alt)).ToArray()

    ''' <summary>Windows Forms raises KeyDown on the focused child only: the Ctrl and Alt keys it gets reach EC110013_KeyDown too, and one that it answers goes no further.</summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If msg.HWnd = Handle OrElse (keyData And (Keys.Control Or Keys.Alt)) = Keys.None Then Return MyBase.ProcessCmdKey(msg, keyData)
        OnKeyDown(New KeyEventArgs(keyData))
        Return CommandKeys.Contains(keyData And Not Keys.Shift) OrElse MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>Creates the document object shared by the header controls and the grids.</summary>
    Private Sub LoadDocumentUI()
        Me.objDocumentUI = New CLS_Book_Document(Me.txtNumDoc, HeaderControls, Me.dgvDetail, Me.dgvSummatories, Nothing, Me.lblDocumentInformation)
        If m_BookDoc IsNot Nothing Then Me.objDocumentUI.HeaderTable = m_BookDoc.dtEnc
    End Sub

    ''' <summary>True when the header row is a document not saved yet.</summary>
    Private Function HasNewDocumentRow() As Boolean
        If m_BookDoc Is Nothing OrElse m_BookDoc.dtEnc Is Nothing OrElse m_BookDoc.dtEnc.Rows.Count = 0 Then Return False
        Return LoadedDocumentNumber() <= 0
    End Function

    ''' <summary>The NUM_DOC of the loaded document, or 0.</summary>
    Private Function LoadedDocumentNumber() As Integer
        If m_BookDoc Is Nothing OrElse m_BookDoc.dtEnc Is Nothing OrElse m_BookDoc.dtEnc.Rows.Count = 0 Then Return 0
        Dim v As Object = m_BookDoc.dtEnc.Rows(0)("NUM_DOC")
        If IsDBNull(v) OrElse Not IsNumeric(v) Then Return 0
        Return CInt(v)
    End Function

    ''' <summary>
    ''' Loads what the number box names: blank starts a new document (a new one already in
    ''' progress is kept), a number loads that document (unless it is the one on screen).
    ''' </summary>
    Private Sub LoadDocument()
        If m_BookDoc Is Nothing Then Exit Sub
        Dim text As String = txtNumDoc.Text.Trim

        If text = "" Then
            If Not HasNewDocumentRow() Then PrepareNewDocument()
            Exit Sub
        End If

        If Not IsNumeric(text) Then
            MessageBox.Show("El número de documento no es válido.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtNumDoc.Text = ""
            If Not HasNewDocumentRow() Then PrepareNewDocument()
            Exit Sub
        End If

        Dim number As Integer = CInt(text)
        If number > 0 AndAlso number = LoadedDocumentNumber() Then Exit Sub

        FindDocument(number)

        If m_BookDoc.dtEnc.Rows.Count = 0 Then
            ' Not found: the screen falls back to a new document.
            txtNumDoc.Text = ""
            PrepareNewDocument()
        ElseIf objDocumentUI IsNot Nothing Then
            ' Mono's grid leaves out the last row added to its table while it shows the new-row line: redrawn.
            If dgvDetail.AllowUserToAddRows Then dgvDetail.AllowUserToAddRows = False : dgvDetail.AllowUserToAddRows = True
            objDocumentUI.UpdateTotals()
        End If
    End Sub

    ''' <summary>Clears the screen and gives it one fresh header row.</summary>
    Private Sub PrepareNewDocument()
        FireNewDocumentCreating()
        ClearForm()
        m_BookDoc.NewDocument()
        If objDocumentUI IsNot Nothing Then
            objDocumentUI.HeaderTable = m_BookDoc.dtEnc
            objDocumentUI.UpdateTotals()
        End If
        picEdit.Visible = False
        m_SavedDocument = False
        SetProgramMessage("")
    End Sub

    ''' <summary>Starts a new document and puts the cursor in the (empty) number box.</summary>
    Private Sub NewDocument()
        If m_BookDoc Is Nothing Then Exit Sub
        PrepareNewDocument()
        txtNumDoc.Text = ""
        If txtNumDoc.Enabled Then txtNumDoc.Focus()
    End Sub

    ''' <summary>Saves the document; the before-saving event may cancel it.</summary>
    Private Sub SaveDocument(ByVal showMessage As Boolean)
        m_SavedDocument = False
        If Not FireBeforeSavingDocument() Then
            SetProgramMessage("El guardado fue cancelado.")
            Exit Sub
        End If

        If Me.dgvDetail IsNot Nothing AndAlso Not Me.dgvDetail.EndEdit() Then
            MessageBox.Show("El detalle tiene un valor no válido; corríjalo antes de grabar.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        SetProgramMessage("Grabando el documento...")
        Dim number As Integer = m_BookDoc.Save()
        PerformStep()

        txtNumDoc.Text = CStr(number)
        picEdit.Visible = True
        SavedDocumentNumber = number
        m_SavedDocument = True
        If objDocumentUI IsNot Nothing Then objDocumentUI.SetDocumentNumber(m_BookDoc.dtEnc)

        If BitacoraBAL IsNot Nothing AndAlso Global.LORVAVEX.PROCNASA.[GLOBAL].gUsuario IsNot Nothing Then
            BitacoraBAL.PushBitacora(Global.LORVAVEX.PROCNASA.[GLOBAL].gUsuario.ID, EstuderEO.CLS_BitacoraInfo.eType.eBookCaptura,
                                     String.Format("eBookCaptura: Book [{0}] Graba el documento [{1}]", If(m_objBook IsNot Nothing, m_objBook.Name, ""), number))
        End If

        FireAfterDocumentIsSaved()

        If showMessage Then
            MessageBox.Show("Documento grabado correctamente.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>Whether the last formIsValid passed: the save closes a child book with OK either way.</summary>
    Private m_FormChecked As Boolean

    ''' <summary>
    ''' Saves a child book's accepted document as the book's own save does (numbering, log row, special
    ''' events) when it passed the save's checks; returns its number, 0 when nothing was saved.
    ''' </summary>
    Friend Function SaveAcceptedChildDocument() As Integer
        If Not m_FormChecked OrElse m_BookDoc.ValidateDocumentforModification() <= 0 Then Return 0
        SaveDocument(False)
        Return If(m_SavedDocument, SavedDocumentNumber, 0)
    End Function

    ''' <summary>The header needs a row and every mandatory field a value.</summary>
    Private Function formIsValid() As Boolean
        If objDocumentUI Is Nothing OrElse m_BookDoc Is Nothing OrElse m_BookDoc.dtEnc Is Nothing Then Return False
        If m_BookDoc.dtEnc.Rows.Count = 0 Then
            ' Keep the captured detail: only the header row is added.
            m_BookDoc.AddHeaderRow()
            objDocumentUI.HeaderTable = m_BookDoc.dtEnc
        End If
        m_FormChecked = objDocumentUI.DataIsValid()
        Return m_FormChecked
    End Function

End Class
