' Part D: the capture's members behind the optional process, the reports and the task lists.

Partial Public Class CTRL_BookCapture

    ''' <summary>
    ''' An option that works on the stored document (report, optional process) first saves the screen:
    ''' True when the document is stored (saved now, or loaded and not modifiable by this user or read-only).
    ''' </summary>
    Private Function SaveDocumentToExecuteThisOption() As Boolean
        If m_BookDoc Is Nothing Then Return False
        Dim loaded As Boolean = txtNumDoc.Text.Trim <> "" AndAlso IsNumeric(txtNumDoc.Text.Trim) AndAlso CInt(txtNumDoc.Text.Trim) > 0
        If Me.[ReadOnly] Then Return loaded
        If loaded AndAlso m_BookDoc.ValidateDocumentforModification() <= 0 Then Return True
        If objDocumentUI IsNot Nothing Then objDocumentUI.CalculateFields()
        If Not formIsValid() Then Return False
        SaveDocument(False)
        Return m_SavedDocument
    End Function

    ''' <summary>The book's task lists (TaskList1, TaskList2): there is no task-list module here, so it only names them.</summary>
    Private Sub ExecuteTaskLists()
        If m_objBook Is Nothing OrElse (m_objBook.TaskList1 <= 0 AndAlso m_objBook.TaskList2 <= 0) Then
            MessageBox.Show("Este book no tiene listas de tareas configuradas.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim lists = {m_objBook.TaskList1, m_objBook.TaskList2}.Where(Function(n) n > 0).Select(Function(n) n.ToString)
        MessageBox.Show(String.Format("Listas de tareas del book: {0}. El módulo de listas de tareas no está disponible.", String.Join(", ", lists)),
                        "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

End Class
