' Finding documents and moving them between books.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess

Namespace Forms

    ''' <summary>
    ''' Advanced search: lists the documents of Book that meet PredefinedFilter and the values the user gives for any of
    ''' Fields (one row each, in their order), with the columns of Fields. Aceptar or a double click returns the row's NUM_DOC.
    ''' </summary>
    Public Class xEBB140017
        Inherits Form

        Protected ReadOnly grid As DataGridView = Dialogs.NewListGrid()
        Protected ReadOnly searchBar As New ToolStrip With {.GripStyle = ToolStripGripStyle.Hidden}
        ''' <summary>One row per field of Fields: its description and the value to look for.</summary>
        Protected ReadOnly valuesGrid As New DataGridView With {.Dock = DockStyle.Top, .Height = 150, .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        Private ReadOnly btnSearch As New ToolStripButton With {.Text = "Buscar"}

        ''' <summary>The fields offered as columns and search fields; Nothing shows every column.</summary>
        Public Property Fields As CLS_Template_Field_Collection
        ''' <summary>An SQL condition every listed document meets ("" for none).</summary>
        Public Property PredefinedFilter As String = ""
        Public Property Book As CLS_BookInfo
        Public Property SelectedDocument As Integer
        ''' <summary>True (all but the import) lists to a user with DocumentosLibro and without Admin_CatalogosGenerales his own documents only, as F4 help does.</summary>
        Protected OwnDocumentsOnly As Boolean = True

        Public Sub New()
            Text = "Búsqueda avanzada"
            Size = New Size(800, 560)
            StartPosition = FormStartPosition.CenterParent
            Dim buttons = Dialogs.AddOkCancel(Me)
            valuesGrid.Columns(valuesGrid.Columns.Add("Campo", "Campo")).ReadOnly = True
            valuesGrid.Columns.Add("Valor", "Valor")
            searchBar.Items.Add(btnSearch)
            Controls.Add(grid)
            Controls.Add(searchBar)
            Controls.Add(valuesGrid)
            AddHandler btnSearch.Click, Sub() Search()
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
            FillValues()
            Search()
            ActiveControl = valuesGrid ' not the first button (Cancelar), which Enter would press
        End Sub

        ''' <summary>One empty value row per field of Fields.</summary>
        Protected Sub FillValues()
            valuesGrid.Rows.Clear()
            For Each f In If(Fields, New CLS_Template_Field_Collection)
                valuesGrid.Rows(valuesGrid.Rows.Add(If(f.Description.Trim() = "", f.FieldName, f.Description), "")).Tag = f
            Next
            valuesGrid.Visible = valuesGrid.Rows.Count > 0
        End Sub

        ''' <summary>The WHERE condition for the predefined filter and the given values (blank ones skipped), adding their
        ''' parameters to args: a NUMERO field with a numeric value must equal it, any other field must contain the text.</summary>
        Friend Shared Function BuildFilter(predefined As String, values As IEnumerable(Of KeyValuePair(Of CLS_Template_Fields, String)), args As List(Of Object)) As String
            Dim conditions As New List(Of String)
            If Not String.IsNullOrWhiteSpace(predefined) Then conditions.Add("(" & predefined & ")")
            For Each v In values
                Dim text = If(v.Value, "").Trim()
                If text = "" Then Continue For
                If v.Key.FieldType.Trim().ToUpper() = "NUMERO" AndAlso IsNumeric(text) Then
                    conditions.Add(String.Format("[{0}] = @p{1}", v.Key.FieldName, args.Count))
                    args.Add(CDbl(text))
                Else
                    conditions.Add(String.Format("CAST([{0}] AS TEXT) LIKE @p{1}", v.Key.FieldName, args.Count))
                    args.Add("%" & text & "%")
                End If
            Next
            Return String.Join(" AND ", conditions)
        End Function

        ''' <summary>Lists the documents of Book that meet PredefinedFilter and the given values.</summary>
        Protected Sub Search()
            If Book Is Nothing OrElse String.IsNullOrWhiteSpace(Book.HeaderTableName) Then grid.DataSource = Nothing : Return
            valuesGrid.EndEdit()
            Dim args As New List(Of Object)
            Dim filter = BuildFilter(PredefinedFilter, valuesGrid.Rows.Cast(Of DataGridViewRow)().Select(
                                     Function(r) New KeyValuePair(Of CLS_Template_Fields, String)(CType(r.Tag, CLS_Template_Fields), CStr(r.Cells(1).Value))), args)
            Dim user = Global.LORVAVEX.PROCNASA.GLOBAL.gUsuario
            If OwnDocumentsOnly AndAlso Not user.Permisos(Global.LORVAVEX.PROCNASA.EnumPermisos.Admin_CatalogosGenerales) AndAlso user.Permisos(Global.LORVAVEX.PROCNASA.EnumPermisos.DocumentosLibro) Then
                filter = If(filter = "", "", filter & " AND ") & "usuario = @p" & args.Count
                args.Add(user.Login)
            End If
            Dim sql = String.Format("SELECT * FROM [{0}]{1} ORDER BY NUM_DOC", Book.HeaderTableName, If(filter = "", "", " WHERE " & filter))
            grid.DataSource = SqlHelper.ExecuteDataTable(sql, args.ToArray())
            ShowFieldColumns()
        End Sub

        ''' <summary>Shows only the columns of Fields (NUM_DOC always), in their order, titled with their descriptions.</summary>
        Private Sub ShowFieldColumns()
            If Fields Is Nothing Then Return
            Dim shown As New List(Of DataGridViewColumn)
            For Each f In Fields
                Dim column = grid.Columns.Cast(Of DataGridViewColumn)().FirstOrDefault(Function(c) String.Equals(c.DataPropertyName, f.FieldName, StringComparison.OrdinalIgnoreCase))
                If column Is Nothing Then Continue For
                If f.Description.Trim() <> "" Then column.HeaderText = f.Description
                column.DisplayIndex = shown.Count
                shown.Add(column)
            Next
            For Each column As DataGridViewColumn In grid.Columns
                column.Visible = shown.Contains(column) OrElse column.DataPropertyName.Equals("NUM_DOC", StringComparison.OrdinalIgnoreCase)
            Next
        End Sub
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
            OwnDocumentsOnly = False
            searchBar.Items.Insert(0, New ToolStripSeparator)
            searchBar.Items.Insert(0, tscBooks)
            searchBar.Items.Insert(0, New ToolStripLabel("Book:"))
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            ' Books with a template: they hold documents.
            Dim books = If(AllowImport, BookLists.GetBooks().Where(Function(b) b.TemplateId > 0).ToList(), New List(Of CLS_BookInfo))
            If Book IsNot Nothing AndAlso Not books.Any(Function(b) b.Id = Book.Id) Then books.Insert(0, Book)
            tscBooks.ComboBox.BindingContext = BindingContext
            tscBooks.ComboBox.DisplayMember = "Name"
            tscBooks.ComboBox.DataSource = books
            If Book IsNot Nothing Then tscBooks.ComboBox.SelectedItem = books.First(Function(b) b.Id = Book.Id)
            ' Another book is searched by its own template's fields, without this book's predefined filter.
            Dim first = Tuple.Create(Book, Fields, PredefinedFilter)
            AddHandler tscBooks.SelectedIndexChanged, Sub()
                                                          Book = TryCast(tscBooks.ComboBox.SelectedItem, CLS_BookInfo)
                                                          Dim same = first.Item1 IsNot Nothing AndAlso Book IsNot Nothing AndAlso Book.Id = first.Item1.Id
                                                          Fields = If(same, first.Item2, New CLS_Book().GetFixedFields("E") +
                                                                      CLS_Template_Field_Collection.getTemplateFields(If(Book Is Nothing, 0, Book.TemplateId), "E"))
                                                          PredefinedFilter = If(same, first.Item3, "")
                                                          FillValues()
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
            If Fields Is Nothing Then Fields = New CLS_Book().GetFixedFields("E") + CLS_Template_Field_Collection.getTemplateFields(Book.TemplateId, "E")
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
            Dim buttons = Dialogs.AddOkCancel(Me)
            AddHandler buttons.Item1.Click, AddressOf Export
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            Dim source = New CLS_Book().GetBook(SourceBookId)
            cboBooks.DisplayMember = "Name"
            cboBooks.DataSource = BookLists.GetBooks().Where(Function(b) b.Id <> SourceBookId AndAlso b.TemplateId = source.TemplateId).ToList()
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
