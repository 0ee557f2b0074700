Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer

''' <summary>
''' A book's header rows as a list (BookGridControl) with an editor of the current row (BookHeaderXtraUserControl1,
''' inside HeaderViewPanelControl, enabled while a row is added or edited). Set TemplateId and BookDataset, then BookId.
''' </summary>
Public Class TabularBookXtraUserControl
    Inherits DevExpress.XtraEditors.XtraUserControl

    Private ReadOnly toolbarPanel As New Panel With {.Dock = DockStyle.Top, .Height = 27}
    Private ReadOnly toolbar As New ToolStrip With {.Dock = DockStyle.Fill, .GripStyle = ToolStripGripStyle.Hidden}
    Public tsbAdd As New ToolStripButton With {.Name = "tsbAdd", .Text = "Agregar"}
    Public tsbEdit As New ToolStripButton With {.Name = "tsbEdit", .Text = "Editar"}
    Private ReadOnly tsbDelete As New ToolStripButton With {.Name = "tsbDelete", .Text = "Eliminar"}
    Private ReadOnly tsbAccept As New ToolStripButton With {.Name = "tsbAccept", .Text = "Aceptar", .Enabled = False}
    Public BookGridControl As DataGridView = Dialogs.NewListGrid()
    Public HeaderViewPanelControl As New Panel With {.Dock = DockStyle.Bottom, .Height = 160, .Enabled = False}
    Public BookHeaderXtraUserControl1 As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .FlowDirection = FlowDirection.TopDown}

    ''' <summary>
    ''' Every assignment to BookId rebuilds the editors and rebinds the list.
    ''' </summary>
    Private m_BookId As Integer
    ''' <summary>
    ''' Cached after the first read of HeaderFields. Changing TemplateId or BookId later does not
    ''' reload it unless HeaderFields is set to Nothing.
    ''' </summary>
    Private m_HeaderFields As CLS_Template_Field_Collection

    Public Property BookDataset As CLS_BookDataset
    Public Property TemplateId As Integer

    ''' <summary>Setting it (after BookDataset) builds the list and the row editor.</summary>
    Public Property BookId As Integer
        Get
            Return m_BookId
        End Get
        Set(value As Integer)
            m_BookId = value
            ' LoadEditors does nothing while BookDataset has no header table, so BookDataset must
            ' be set before BookId.
            LoadEditors()
        End Set
    End Property

    ''' <summary>The header fields of TemplateId (of the book's template when TemplateId is 0).</summary>
    Public Property HeaderFields As CLS_Template_Field_Collection
        Get
            If m_HeaderFields Is Nothing Then
                ' With TemplateId at 0 the book is looked up through m_BookId. This runs from
                ' LoadEditors, after m_BookId is assigned.
                Dim template = If(TemplateId > 0, TemplateId, New CLS_Book().GetBook(m_BookId).TemplateId)
                m_HeaderFields = CLS_Template_Field_Collection.getTemplateFields(template, "E")
            End If
            Return m_HeaderFields
        End Get
        Set(value As CLS_Template_Field_Collection)
            m_HeaderFields = value
        End Set
    End Property

    Public Sub New()
        toolbar.Items.AddRange(New ToolStripItem() {tsbAdd, tsbEdit, tsbDelete, New ToolStripSeparator, tsbAccept})
        ' The toolbar sits one level inside this control: the integrator looks for it from tsbAdd.Owner.Parent upwards.
        toolbarPanel.Controls.Add(toolbar)
        HeaderViewPanelControl.Controls.Add(BookHeaderXtraUserControl1)
        ' Added before the docked panels: WinForms docks the last-added control first, so the
        ' toolbar takes the top edge, the editor panel takes the bottom edge, and the grid fills
        ' what is left.
        Controls.Add(BookGridControl)
        Controls.Add(HeaderViewPanelControl)
        Controls.Add(toolbarPanel)
        AddHandler tsbAdd.Click, AddressOf AddRow
        ' Editing starts only when the list has a current row.
        AddHandler tsbEdit.Click, Sub() If CurrentRow() IsNot Nothing Then SetEditing(True)
        AddHandler tsbAccept.Click, AddressOf AcceptRow
        AddHandler tsbDelete.Click, AddressOf DeleteRow
        ' The column setup is reapplied each time the grid finishes binding, including after
        ' LoadEditors sets DataSource.
        AddHandler BookGridControl.DataBindingComplete, AddressOf ConfigureColumns
    End Sub

    Private ReadOnly Property Table As DataTable
        Get
            Return If(BookDataset Is Nothing, Nothing, BookDataset.HeaderTable)
        End Get
    End Property

    Private Sub LoadEditors()
        If Table Is Nothing Then Return
        BookHeaderXtraUserControl1.Controls.Clear()
        For Each field In HeaderFields
            ' Hidden fields, and fields with no column in the header table, get no editor.
            If field.Hide OrElse Not Table.Columns.Contains(field.FieldName) Then Continue For
            Dim editor As CTRL_BASE
            ' The field type is trimmed and upper-cased before matching. Any type not listed
            ' becomes a memo or a text editor, depending on MultiLine.
            Select Case field.FieldType.Trim.ToUpper
                Case "CLAVE" : editor = New CTRL_CLAVE(field, Nothing)
                Case "NUMERO" : editor = New CTRL_NUMERO(field, Nothing)
                Case "FECHA" : editor = New CTRL_FECHA(field, Nothing)
                Case "SINO" : editor = New CTRL_CheckBox(field, Nothing)
                Case "ARCHIVO" : editor = New CTRL_FILE(field, Nothing)
                Case Else : editor = If(field.MultiLine, CType(New CTRL_MEMO(field, Nothing), CTRL_BASE), New CTRL_TEXTO(field, Nothing))
            End Select
            BookHeaderXtraUserControl1.Controls.Add(editor) ' placed first, so its binding follows the list's current row
            ' Each editor is bound to the same table that the grid lists.
            editor.BindTable(Table)
        Next
        ' Assigned after the editors exist, so the DataBindingComplete this raises lets
        ' ConfigureColumns title the columns.
        BookGridControl.DataSource = Table
    End Sub

    ''' <summary>Keys and hidden fields are not listed; columns are titled with the fields' descriptions.</summary>
    Private Sub ConfigureColumns(sender As Object, e As DataGridViewBindingCompleteEventArgs)
        For Each column As DataGridViewColumn In BookGridControl.Columns
            Dim field = HeaderFields.FirstOrDefault(Function(f) String.Equals(f.FieldName, column.DataPropertyName, StringComparison.OrdinalIgnoreCase))
            ' CVE_ENC is hidden whatever the fields say. A column with no matching field stays
            ' visible.
            column.Visible = Not column.DataPropertyName.Equals("CVE_ENC", StringComparison.OrdinalIgnoreCase) AndAlso (field Is Nothing OrElse Not field.Hide)
            ' A blank description leaves the column's generated header text.
            If field IsNot Nothing AndAlso field.Description.Trim <> "" Then column.HeaderText = field.Description
        Next
    End Sub

    Private Function Manager() As CurrencyManager
        ' This manager's Position is the grid's current row. AddRow moves it, and CurrentRow reads
        ' it.
        Return DirectCast(BookGridControl.BindingContext(Table), CurrencyManager)
    End Function

    Private Function CurrentRow() As DataRow
        ' Returns Nothing when there is no table, when the list is empty, or when it has no
        ' position.
        If Table Is Nothing OrElse Manager().Position < 0 OrElse Manager().Count = 0 Then Return Nothing
        Return DirectCast(Manager().Current, DataRowView).Row
    End Function

    Private Sub SetEditing(editing As Boolean)
        HeaderViewPanelControl.Enabled = editing
        ' The grid is disabled while editing, so the current row cannot change under the editors.
        BookGridControl.Enabled = Not editing
        tsbAdd.Enabled = Not editing
        tsbEdit.Enabled = Not editing
        tsbDelete.Enabled = Not editing
        tsbAccept.Enabled = editing
    End Sub

    Private Sub AddRow(sender As Object, e As EventArgs)
        If Table Is Nothing Then Return
        ' The row joins the table at once, so it stays even if Aceptar is never pressed.
        Table.Rows.Add(Table.NewRow())
        ' Moves the current position to the last item of the list, where the editors show it.
        Manager().Position = Manager().Count - 1
        SetEditing(True)
    End Sub

    Private Sub AcceptRow(sender As Object, e As EventArgs)
        ' Validate pushes the focused editor's value into its binding. EndCurrentEdit then commits
        ' the pending row edit.
        Validate()
        If Table IsNot Nothing Then Manager().EndCurrentEdit()
        SetEditing(False)
    End Sub

    Private Sub DeleteRow(sender As Object, e As EventArgs)
        Dim row = CurrentRow()
        If row Is Nothing Then Return
        If MessageBox.Show("¿Desea eliminar el renglón seleccionado?", "Información", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            ' DataRow.Delete removes an added row outright and marks any other row Deleted.
            row.Delete()
        End If
    End Sub

End Class
