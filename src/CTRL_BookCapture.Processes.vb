Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess

Partial Public Class CTRL_BookCapture

    ''' <summary>
    ''' An option that works on the stored document (report, optional process, task lists) first saves a changed
    ''' document that this user may change; True when there is a stored document to run it on.
    ''' </summary>
    Private Function SaveDocumentToExecuteThisOption() As Boolean
        If m_BookDoc Is Nothing OrElse m_BookDoc.dtEnc Is Nothing Then Return False
        Dim changed As Boolean = m_BookDoc.dtEnc.GetChanges() IsNot Nothing OrElse (m_BookDoc.dtDet IsNot Nothing AndAlso m_BookDoc.dtDet.GetChanges() IsNot Nothing)
        If changed AndAlso Not Me.[ReadOnly] AndAlso m_BookDoc.ValidateDocumentforModification() > 0 Then
            If objDocumentUI IsNot Nothing Then objDocumentUI.CalculateFields()
            If Not formIsValid() Then Return False
            SaveDocument(False)
            Return m_SavedDocument
        End If
        Return LoadedDocumentNumber() > 0
    End Function

    ''' <summary>Runs the processes of the book's task lists (TaskList1, then TaskList2), each list in its order, for the current document.</summary>
    Private Sub ExecuteTaskLists()
        If m_objBook Is Nothing OrElse (m_objBook.TaskList1 <= 0 AndAlso m_objBook.TaskList2 <= 0) Then
            MessageBox.Show("Este book no tiene listas de tareas configuradas.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If Not SaveDocumentToExecuteThisOption() Then Return
        For Each listId In {m_objBook.TaskList1, m_objBook.TaskList2}
            If listId <= 0 Then Continue For
            For Each row As DataRow In SqlHelper.ExecuteDataTable("SELECT Process, Parameters FROM eBookTaskListProcesses WHERE TaskListId = @p0 ORDER BY [Order]", listId).Rows
                Dim program As String = row("Process").ToString.Trim
                Dim parameters As String = Global.LORVAVEX.PROCNASA.Funciones.parseParametros(row("Parameters").ToString, txtNumDoc.Text.Trim)
                Dim command As String = program & " " & parameters
                If Not IO.File.Exists(program) Then
                    MessageBox.Show("El proceso especificado no se encuentra", "Alerta", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Continue For
                End If
                BitacoraBAL.PushBitacora(Global.LORVAVEX.PROCNASA.GLOBAL.gUsuario.ID, CLS_BitacoraInfo.eType.eBookCaptura,
                                         String.Format("eBookCaptura: Book [{0}] Lista de tareas [{1}]: se manda a ejecutar el proceso [{2}].", m_objBook.Name, listId, command))
                ' Each process ends before the next one of the list starts; a path with spaces stays whole.
                Using p As Process = Process.Start(program, parameters)
                    p.WaitForExit()
                End Using
            Next
        Next
    End Sub

End Class
