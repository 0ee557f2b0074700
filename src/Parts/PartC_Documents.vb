' Part C: finding documents and moving them between books.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess

Namespace Forms

    ''' <summary>
    ''' Advanced search: lists the documents of Book (restricted by PredefinedFilter) with the columns of Fields,
    ''' filtered by "field contains text". Aceptar or a double click returns the row's NUM_DOC in SelectedDocument.
    ''' </summary>
    Public Class xEBB140017
        Inherits Form

        Protected ReadOnly grid As DataGridView = PartsForms.NewListGrid()
        Protected ReadOnly searchBar As New ToolStrip With {.GripStyle = ToolStripGripStyle.Hidden}
        Private ReadOnly cboField As New ToolStripComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 180}
        Private ReadOnly txtValue As New ToolStripTextBox With {.Width = 180}
        Private ReadOnly btnSearch As New ToolStripButton With {.Text = "Buscar"}

        ''' <summary>The fields offered as columns and search fields; Nothing shows every column.</summary>
        Public Property Fields As CLS_Template_Field_Collection
        ''' <summary>An SQL condition every listed document meets ("" for none).</summary>
        Public Property PredefinedFilter As String = ""
        Public Property Book As CLS_BookInfo
        Public Property SelectedDocument As Integer

        Public Sub New()
            Text = "Búsqueda avanzada"
            Size = New Size(800, 500)
            StartPosition = FormStartPosition.CenterParent
            Dim buttons = PartsForms.AddOkCancel(Me)
            searchBar.Items.AddRange(New ToolStripItem() {New ToolStripLabel("Campo:"), cboField, New ToolStripLabel("Contiene:"), txtValue, btnSearch})
            Controls.Add(grid)
            Controls.Add(searchBar)
            AddHandler btnSearch.Click, Sub() Search()
            AddHandler txtValue.KeyDown, Sub(s, e)
                                             If e.KeyCode = Keys.Enter Then Search() : e.SuppressKeyPress = True
                                         End Sub
            AddHandler grid.CellDoubleClick, Sub(s, e)
                                                 If e.RowIndex >= 0 Then buttons.Item1.PerformClick()
                                             End Sub
            AddHandler buttons.Item1.Click, Sub()
                                                Dim row = If(grid.CurrentRow Is Nothing, Nothing, TryCast(grid.CurrentRow.DataBoundItem, DataRowView))
                                                If row Is Nothing Then DialogResult = DialogResult.None : Return
                                                SelectedDocument = CInt(row("NUM_DOC"))
                                            End Sub
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            Search()
        End Sub

        ''' <summary>Lists the documents of Book that meet PredefinedFilter and the search bar.</summary>
        Protected Sub Search()
            If Book Is Nothing OrElse String.IsNullOrWhiteSpace(Book.HeaderTableName) Then grid.DataSource = Nothing : Return
            Dim conditions As New List(Of String)
            Dim args As New List(Of Object)
            If Not String.IsNullOrWhiteSpace(PredefinedFilter) Then conditions.Add("(" & PredefinedFilter & ")")
            Dim field = TryCast(cboField.SelectedItem, SearchField)
            If field IsNot Nothing AndAlso txtValue.Text.Trim <> "" Then
                conditions.Add(String.Format("CAST([{0}] AS TEXT) LIKE @p0", field.Name))
                args.Add("%" & txtValue.Text.Trim & "%")
            End If
            Dim sql = String.Format("SELECT * FROM [{0}]{1} ORDER BY NUM_DOC", Book.HeaderTableName,
                                    If(conditions.Count = 0, "", " WHERE " & String.Join(" AND ", conditions)))
            Dim dt = SqlHelper.ExecuteDataTable(sql, args.ToArray())
            grid.DataSource = dt
            ShowFieldColumns(dt)
        End Sub

        ''' <summary>Shows only the columns of Fields (NUM_DOC always), titled with their descriptions; fills the field list once.</summary>
        Private Sub ShowFieldColumns(dt As DataTable)
            Dim shown As New List(Of SearchField)
            For Each column As DataGridViewColumn In grid.Columns
                Dim f = If(Fields Is Nothing, Nothing, Fields.FirstOrDefault(Function(x) String.Equals(x.FieldName, column.DataPropertyName, StringComparison.OrdinalIgnoreCase)))
                column.Visible = Fields Is Nothing OrElse f IsNot Nothing OrElse column.DataPropertyName.Equals("NUM_DOC", StringComparison.OrdinalIgnoreCase)
                If f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.Description) Then column.HeaderText = f.Description
                If column.Visible Then shown.Add(New SearchField With {.Name = column.DataPropertyName, .Caption = column.HeaderText})
            Next
            If cboField.Items.Count = 0 Then
                cboField.Items.AddRange(shown.ToArray())
                If cboField.Items.Count > 0 Then cboField.SelectedIndex = 0
            End If
        End Sub

        ''' <summary>Forgets the field list (another book's columns are coming).</summary>
        Protected Sub ResetSearchFields()
            cboField.Items.Clear()
            txtValue.Clear()
        End Sub

        Private Class SearchField
            Public Name As String
            Public Caption As String
            Public Overrides Function ToString() As String
                Return Caption
            End Function
        End Class
    End Class

    ''' <summary>The advanced search under its other name.</summary>
    Public Class xEBC140015
        Inherits xEBB140017
    End Class

    ''' <summary>Import: the advanced search over a book chosen in tscBooks (Book or, with AllowImport, any book).</summary>
    Public Class EB140016
        Inherits xEBB140017

        Public tscBooks As New ToolStripComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 220}
        ''' <summary>True lets the user pick any book; False only Book.</summary>
        Public Property AllowImport As Boolean

        Public Sub New()
            Text = "Importar documento"
            searchBar.Items.Insert(0, New ToolStripSeparator)
            searchBar.Items.Insert(0, tscBooks)
            searchBar.Items.Insert(0, New ToolStripLabel("Book:"))
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            Dim books = If(AllowImport, PartsData.GetBooks(), New List(Of CLS_BookInfo))
            If Book IsNot Nothing AndAlso Not books.Any(Function(b) b.Id = Book.Id) Then books.Insert(0, Book)
            tscBooks.ComboBox.DisplayMember = "Name"
            tscBooks.ComboBox.DataSource = books
            If Book IsNot Nothing Then tscBooks.ComboBox.SelectedItem = books.First(Function(b) b.Id = Book.Id)
            AddHandler tscBooks.SelectedIndexChanged, Sub()
                                                          Book = TryCast(tscBooks.ComboBox.SelectedItem, CLS_BookInfo)
                                                          ResetSearchFields()
                                                          Search()
                                                      End Sub
            MyBase.OnLoad(e)
        End Sub
    End Class

    ''' <summary>Navigates the rows of book BookId: every document, to pick one.</summary>
    Public Class xEBB170010
        Inherits xEBB140017

        Public Property BookId As Integer

        Public Sub New()
            Text = "Documentos"
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            If Book Is Nothing Then Book = New CLS_Book().GetBook(BookId)
            MyBase.OnLoad(e)
        End Sub
    End Class

    ''' <summary>Exports document DocumentId of book SourceBookId into a new document of another book of the same template.</summary>
    Public Class xEBP190010
        Inherits Form

        Private ReadOnly cboBooks As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(12, 32), .Width = 360}
        Private ReadOnly chkClear As New CheckBox With {.Text = "Limpiar la pantalla al terminar", .Location = New Point(12, 64), .AutoSize = True, .Checked = True}

        Public Property SourceBookId As Integer
        Public Property DocumentId As Integer
        Public Property BookDocument As Global.LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Book_Document
        ''' <summary>After OK: the user asked to clear the capture screen.</summary>
        Public Property ClearScreen As Boolean

        Public Sub New()
            Text = "Exportar documento"
            ClientSize = New Size(390, 130)
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            Controls.Add(New Label With {.Text = "Book destino:", .Location = New Point(12, 12), .AutoSize = True})
            Controls.Add(cboBooks)
            Controls.Add(chkClear)
            Dim buttons = PartsForms.AddOkCancel(Me)
            AddHandler buttons.Item1.Click, AddressOf Export
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            Dim source = New CLS_Book().GetBook(SourceBookId)
            cboBooks.DisplayMember = "Name"
            cboBooks.DataSource = PartsData.GetBooks().Where(Function(b) b.Id <> SourceBookId AndAlso b.TemplateId = source.TemplateId).ToList()
        End Sub

        Private Sub Export(sender As Object, e As EventArgs)
            Dim target = TryCast(cboBooks.SelectedItem, CLS_BookInfo)
            If target Is Nothing Then
                MessageBox.Show("No hay otro book con la misma plantilla.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                DialogResult = DialogResult.None
                Return
            End If
            Try
                Dim document As New Global.LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Book_Document(target)
                document.ImportDocument(SourceBookId, DocumentId)
                Dim number = document.Save()
                ClearScreen = chkClear.Checked
                MessageBox.Show(String.Format("Documento exportado al book [{0}] con el número {1}.", target.Name, number), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                DialogResult = DialogResult.None
            End Try
        End Sub
    End Class

End Namespace
