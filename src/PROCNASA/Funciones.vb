Namespace Global.LORVAVEX.PROCNASA

    Public Module Funciones

        ''' <summary>Keeps only letters, digits and underscores (for control names).</summary>
        Public Function RemoveSpecialCharacters(s As String) As String
            ' Nothing becomes an empty string, so callers can always build a name from the result.
            If s Is Nothing Then Return ""
            Dim sb As New System.Text.StringBuilder(s.Length)
            For Each c As Char In s
                ' Char.IsLetterOrDigit also accepts non-ASCII letters such as "ñ"; "a-b c_1"
                ' becomes "abc_1".
                If Char.IsLetterOrDigit(c) OrElse c = "_"c Then sb.Append(c)
            Next
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Puts the document number into a process's parameters: every @NUM_DOC (any case) is
        ''' replaced by the number; when the text has no @NUM_DOC the number is appended after a space.
        ''' </summary>
        Public Function parseParametros(parameters As String, numDoc As Object) As String
            ' A missing number becomes "0"; otherwise the number's string form, trimmed.
            Dim num As String = If(numDoc Is Nothing OrElse IsDBNull(numDoc), "0", CStr(numDoc).Trim())
            Dim p As String = If(parameters, "").Trim()
            If p.IndexOf("@NUM_DOC", StringComparison.OrdinalIgnoreCase) >= 0 Then
                ' Start 1 with count -1 replaces every match, and CompareMethod.Text ignores case:
                ' "X @num_doc Y" with 15 gives "X 15 Y".
                Return Replace(p, "@NUM_DOC", num, 1, -1, CompareMethod.Text)
            End If
            ' Empty parameters give just the number, and "X" gives "X 15".
            If p = "" Then Return num
            Return p & " " & num
        End Function

        ''' <summary>
        ''' Modal picker over dt (filtered through DataView.RowFilter when filter is not empty) showing
        ''' the listed columns. Enter, double click or Aceptar return the selected row; Cancelar or
        ''' Escape return Nothing.
        ''' </summary>
        Public Function ayudaF4x_(dt As DataTable, filter As String, title As String, returnField As String,
                                  field1 As String, field2 As String, header2 As String,
                                  field3 As String, header3 As String,
                                  field4 As String, header4 As String) As DataRow
            If dt Is Nothing Then Return Nothing
            ' field1 serves as its own header, so the first column's title is its field name; the
            ' form skips fields that are blank or missing from dt.
            Using frm As New FRM_AyudaF4(dt, filter, title,
                                         {field1, field2, field3, field4},
                                         {field1, header2, header3, header4})
                ' SelectedRow is dt's own row behind the chosen view row, not a copy.
                If frm.ShowDialog() = DialogResult.OK Then Return frm.SelectedRow
            End Using
            Return Nothing
        End Function

    End Module

    ''' <summary>The form behind Funciones.ayudaF4x_.</summary>
    Friend Class FRM_AyudaF4
        Inherits Form

        ''' <summary>
        ''' AutoGenerateColumns is off, so only the columns added in the constructor appear unless
        ''' none of the requested fields exist.
        ''' </summary>
        Private ReadOnly grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .MultiSelect = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .RowHeadersVisible = False, .AutoGenerateColumns = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        Public SelectedRow As DataRow

        ''' <summary>
        ''' fields and headers are read by the same index, so header i titles field i.
        ''' </summary>
        Public Sub New(dt As DataTable, filter As String, title As String, fields() As String, headers() As String)
            Text = If(title, "")
            StartPosition = FormStartPosition.CenterParent
            Size = New Size(640, 420)
            MinimizeBox = False
            MaximizeBox = False
            ShowInTaskbar = False

            Dim view As New DataView(dt)
            ' The filter uses DataView.RowFilter expression syntax; an invalid expression throws
            ' here, before the form is shown.
            If Not String.IsNullOrWhiteSpace(filter) Then view.RowFilter = filter

            For i As Integer = 0 To fields.Length - 1
                Dim f As String = fields(i)
                If String.IsNullOrWhiteSpace(f) OrElse Not dt.Columns.Contains(f) Then Continue For
                Dim h As String = headers(i)
                grid.Columns.Add(New DataGridViewTextBoxColumn With {
                    .Name = "col" & i, .DataPropertyName = dt.Columns(f).ColumnName,
                    .HeaderText = If(String.IsNullOrWhiteSpace(h), f, h)})
            Next
            ' When none of the requested fields exist, every column of dt is shown instead of an
            ' empty grid.
            If grid.Columns.Count = 0 Then grid.AutoGenerateColumns = True
            grid.DataSource = view

            ' DialogResult.None keeps the form open when the button is clicked; Accept closes it
            ' only once a row is current.
            Dim btnOk As New Button With {.Text = "Aceptar", .DialogResult = DialogResult.None, .Width = 90}
            Dim btnCancel As New Button With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .Width = 90}
            ' RightToLeft flow puts the first added button, Cancelar, at the right edge with
            ' Aceptar to its left.
            Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
            buttons.Controls.Add(btnCancel)
            buttons.Controls.Add(btnOk)
            Controls.Add(grid)
            Controls.Add(buttons)
            CancelButton = btnCancel

            AddHandler btnOk.Click, Sub() Accept()
            ' RowIndex -1 is the header row, so a double click on a column title does not accept.
            AddHandler grid.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then Accept()
        End Sub

        ''' <summary>Enter accepts the current row and Escape cancels, whichever control has the focus.</summary>
        Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
            ' Handled at form level before the focused control gets the key, so Enter selects
            ' instead of moving to the next grid row.
            If keyData = Keys.Enter Then
                Accept()
                Return True
            ElseIf keyData = Keys.Escape Then
                DialogResult = DialogResult.Cancel
                Return True
            End If
            Return MyBase.ProcessCmdKey(msg, keyData)
        End Function

        Private Sub Accept()
            ' With no current row (for example when the filter matched nothing) the form stays
            ' open and SelectedRow stays Nothing.
            If grid.CurrentRow Is Nothing Then Exit Sub
            Dim drv As DataRowView = TryCast(grid.CurrentRow.DataBoundItem, DataRowView)
            If drv Is Nothing Then Exit Sub
            ' Setting DialogResult on a modal form closes it, and ShowDialog returns OK.
            SelectedRow = drv.Row
            DialogResult = DialogResult.OK
        End Sub
    End Class

End Namespace
