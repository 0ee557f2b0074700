' Finding documents and moving them between books, run through the example's window.
Imports DevExpress.XtraBars
Imports BL = LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.WinForms.eBOOK
Imports LORVAVEX.MINETRA.WinForms.eBOOK.Forms
Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>
''' Each test builds its own Ui, which recreates the database and signs in "demo" with permisos "8"
''' unless given others; forms that open modally are driven through OnDialog, which Ui's timer
''' invokes once for each new modal form.
''' </summary>
Public Class SearchAndTransferTests

    Private Shared Function Header(c As CTRL_BookCapture, field As String) As String
        ' Single throws unless exactly one header control carries that field name, and
        ' Convert.ToString turns Nothing or DBNull into "", which is why an empty header compares
        ' equal to "".
        Return Convert.ToString(c.objDocumentUI.HeaderPanel.Controls.OfType(Of CTRL_BASE)().Single(Function(x) x.Field.FieldName = field).Editor.EditValue)
    End Function

    ''' <summary>The search form's grid of values (Campo, Valor) or of the documents found.</summary>
    Private Shared Function Grid(f As Form, values As Boolean) As DataGridView
        ' The two grids are told apart only by the "Valor" column, so Single fails if the form has
        ' more or fewer than one grid of each kind.
        Return f.Controls.OfType(Of DataGridView)().Single(Function(g) g.Columns.Contains("Valor") = values)
    End Function

    Private Shared Function Found(f As Form) As String
        ' Joins the NUM_DOC of every listed row, so two documents give "1,2" and an empty list
        ' gives "".
        Return String.Join(",", Grid(f, False).Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("NUM_DOC").Value)))
    End Function

    ''' <summary>Gives a value for the field of that caption and presses Buscar.</summary>
    Private Shared Sub Search(f As Form, caption As String, value As String)
        ' An empty caption leaves every value blank and only runs the search; otherwise the row is
        ' matched on its first cell and the value goes into its second.
        If caption <> "" Then Grid(f, True).Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(0).Value) = caption).Cells(1).Value = value
        f.Controls.OfType(Of ToolStrip)().Single().Items.OfType(Of ToolStripButton)().Single().PerformClick()
    End Sub

    Private Shared Sub Click(f As Form, name As String)
        ' Find searches nested controls too, and indexing the empty result throws if no control
        ' has that name.
        CType(f.Controls.Find(name, True)(0), Button).PerformClick()
    End Sub

    <Fact>
    Public Sub AdvancedSearchLoadsTheDocumentFoundAndCancelKeepsTheScreen()
        Using ui As New Ui()
            Dim c = ui.OpenBook(1).BookCapture
            Dim captions As String() = Nothing, list = ""
            ' OnDialog is set before the click because the dialog is handled while PerformClick is
            ' still inside its modal loop.
            ui.OnDialog = Sub(f)
                              captions = Grid(f, True).Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(0).Value)).ToArray()
                              ' The lower-case "comer" lists document 1, whose client name is
                              ' "Comercial del Norte".
                              Search(f, "Nombre del cliente", "comer")
                              list = Found(f)
                              Click(f, "btnOK")
                          End Sub
            c.AdvancedSearchBarButtonItem.PerformClick()
            Ui.Pump()
            Assert.Equal({"Número de documento", "Usuario", "Cliente", "Nombre del cliente", "Fecha del pedido", "Descuento", "Urgente",
                          "Referencia interna", "Observaciones", "Archivo adjunto", "Pedido de origen"}, captions)
            Assert.Equal("1", list)
            Assert.Equal("1", c.txtNumDoc.Text)
            Assert.Equal("C001", Header(c, "CLIENTE"))

            ' A new handler is needed because the timer records each handled form and never
            ' invokes a handler twice for the same form.
            ui.OnDialog = Sub(f) Click(f, "btnCancel")
            c.AdvancedSearchBarButtonItem.PerformClick()
            Ui.Pump()
            Assert.Equal("1", c.txtNumDoc.Text)
            Assert.Equal("C001", Header(c, "CLIENTE"))
            ' No message box may appear in either round, loaded or cancelled.
            Assert.Empty(ui.Messages)
        End Using
    End Sub

    ''' <summary>Imports the first document of PEDIDOS_SUCURSAL through the import dialog.</summary>
    Private Shared Sub ImportFromBranch(ui As Ui, c As CTRL_BookCapture)
        ui.OnDialog = Sub(f)
                          Dim books = CType(f, EB140016).tscBooks
                          ' FindIndex gives -1 when no book has that name, which leaves the combo
                          ' without a selection.
                          books.SelectedIndex = books.Items.Cast(Of Object)().ToList().FindIndex(Function(b) b.Name = "PEDIDOS_SUCURSAL")
                          Click(f, "btnOK")
                      End Sub
        c.ImportDocumentBarButtonItem.PerformClick()
        Ui.Pump()
    End Sub

    <Fact>
    Public Sub ImportsADocumentOfAnotherBookAsANewUnsavedOne()
        Using ui As New Ui()
            Dim c = ui.OpenBook(1).BookCapture
            ImportFromBranch(ui, c)
            Assert.Equal("Abarrotes del Sur", Header(c, "NOMBRE"))
            ' IsNewRow is skipped so the grid's blank input row is not counted as a detail.
            Assert.Equal({"Folder"}, c.dgvDetail.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).Select(Function(r) CStr(r.Cells("DESCRIPCION").Value)))
            Assert.Equal("", c.txtNumDoc.Text)
            ' Unlike the direct business-layer import below, where PEDIDO_ORIGEN holds 1, the
            ' screen leaves both the number and the origin empty, and the dataset row holds DBNull
            ' for each.
            Assert.Equal("", Header(c, "PEDIDO_ORIGEN"))
            Assert.True(IsDBNull(c.BookDataset.dtEnc.Rows(0)("NUM_DOC")) AndAlso IsDBNull(c.BookDataset.dtEnc.Rows(0)("PEDIDO_ORIGEN")))
            ' LIKE with a leading % matches entries ending in that text, so exactly one import
            ' attempt must be logged.
            Assert.Equal(1L, SqlHelper.ExecuteScalar("SELECT COUNT(*) FROM Bitacora WHERE Text LIKE '%Intenta la importación del documento [1]'"))
            Assert.Empty(ui.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub AnImportOverALoadedDocumentShowsTheImportedTotalsAndANewDocumentsLabel()
        Using ui As New Ui()
            ' Adds a second line to branch document 1, so the imported total is 14 for Folder plus
            ' 17 for Sobre, giving 31.
            SqlHelper.ExecuteNonQuery("INSERT INTO PedidosSucDET (CVE_ENC, DESCRIPCION, CANTIDAD, PRECIO, IMPORTE) VALUES (1, 'Sobre', 2, 8.5, 17.0)")
            Dim c = ui.OpenBook(1).BookCapture
            c.txtNumDoc.Focus()
            c.txtNumDoc.Text = "1"
            ' Moving focus off the number box loads document 1, so the import then lands on top of
            ' a loaded document.
            c.SelectNextControl(c.txtNumDoc, True, True, True, True)
            ImportFromBranch(ui, c)
            Assert.Equal(31.0, CType(c.dgvSummatories.DataSource, DataTable).Rows(0)("IMPORTE"))
            Assert.Equal("", c.lblDocumentInformation.Text)
        End Using
    End Sub

    ''' <summary>Without Admin_CatalogosGenerales, DocumentosLibro lists the user's own documents only, as F4 help does.</summary>
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub TheSearchAndNavigateListsShowOnlyTheDocumentsTheUserMayOpen(search As Boolean)
        Using ui As New Ui()
            Dim list = ""
            ui.OnDialog = Sub(f)
                              list = Found(f)
                              Click(f, "btnCancel")
                          End Sub
            Dim c = ui.OpenBook(1).BookCapture
            ' Visibility is set to Always so either item is shown whatever the user's permissions
            ' would hide.
            Dim button = If(search, c.AdvancedSearchBarButtonItem, c.NavigateRowsBarButtonItem)
            button.Visibility = BarItemVisibility.Always
            button.PerformClick()
            Ui.Pump()
            ' With the default permisos "8" only document 1 is listed; with "0,8", in
            ' NavigateRowsWhenShownLoadsTheChosenDocument, documents 1 and 2 are listed.
            Assert.Equal("1", list)
        End Using
    End Sub

    <Fact>
    Public Sub ExportsTheLoadedDocumentAsTheNextOfTheOtherBookOfTheTemplate()
        Using ui As New Ui()
            Dim c = ui.OpenBook(1).BookCapture
            c.ExportDocumentBarButtonItem.PerformClick()
            Ui.Pump(100)
            ' With nothing loaded, the export stops at this message; Pump(100) gives the box time
            ' to be answered.
            Assert.Equal({"Primero debe seleccionar un documento a exportar."}, ui.Messages)

            c.txtNumDoc.Focus()
            c.txtNumDoc.Text = "1"
            c.SelectNextControl(c.txtNumDoc, True, True, True, True)
            Dim books As String() = Nothing
            ui.OnDialog = Sub(f)
                              Dim combo = f.Controls.OfType(Of ComboBox)().Single()
                              books = combo.Items.Cast(Of Object)().Select(Function(b) CStr(b.Name)).ToArray()
                              ' Index 1 is PEDIDOS_SUCURSAL, by the order the next assertion
                              ' checks.
                              combo.SelectedIndex = 1
                              f.BeginInvoke(Sub() Click(f, "btnOK")) ' its message box comes after this tick
                          End Sub
            c.ExportDocumentBarButtonItem.PerformClick()
            Ui.Pump()
            Assert.Equal({"PEDIDOS_MES", "PEDIDOS_SUCURSAL"}, books)
            Assert.Equal("Documento exportado al book [PEDIDOS_SUCURSAL] con el número 2.", ui.Messages.Last())
            ' The export becomes number 2 because the branch book already holds document 1, and
            ' the join counts one row for each of its two detail lines.
            Assert.Equal(2L, SqlHelper.ExecuteScalar("SELECT COUNT(*) FROM PedidosSucENC e JOIN PedidosSucDET d ON d.CVE_ENC = e.CVE_ENC WHERE e.NUM_DOC = 2 AND e.NOMBRE = 'Comercial del Norte'"))
            ' After a successful export the screen is left empty.
            Assert.Equal("", c.txtNumDoc.Text)
            Assert.Equal("", Header(c, "NOMBRE"))
        End Using
    End Sub

    <Fact>
    Public Sub NavigateRowsWhenShownLoadsTheChosenDocument()
        Using ui As New Ui("demo", "0,8")
            Dim c = ui.OpenBook(1).BookCapture
            Assert.Equal(BarItemVisibility.Never, c.NavigateRowsBarButtonItem.Visibility)
            c.NavigateRowsBarButtonItem.Visibility = BarItemVisibility.Always
            Dim list = ""
            ui.OnDialog = Sub(f)
                              list = Found(f)
                              ' btnOK loads the current row, the first one, which is document 1
                              ' with "Comercial del Norte".
                              Click(f, "btnOK")
                          End Sub
            c.NavigateRowsBarButtonItem.PerformClick()
            Ui.Pump()
            Assert.Equal("1,2", list)
            Assert.Equal("Comercial del Norte", Header(c, "NOMBRE"))
        End Using
    End Sub

    ''' <summary>The documents of PEDIDOS listed for a predefined filter and one value given.</summary>
    <Theory>
    <InlineData("", "Número de documento", "2", "2")>
    <InlineData("", "Nombre del cliente", "PAPEL", "2")>
    <InlineData("", "Fecha del pedido", "2024-03", "1,2")>
    <InlineData("usuario = 'demo'", "", "", "1")>
    <InlineData("usuario = 'demo'", "Nombre del cliente", "papel", "")>
    Public Sub SearchFilterJoinsThePredefinedFilterAndTheGivenValues(predefined As String, caption As String, value As String, expected As String)
        Using ui As New Ui("demo", "0")
            Dim book = New BL.CLS_Book().GetBook(1)
            ' The search form is built directly, without the host window, from the fixed "E"
            ' fields followed by the book's template "E" fields.
            Using f As New xEBB140017 With {.Book = book, .PredefinedFilter = predefined,
                    .Fields = New BL.CLS_Book().GetFixedFields("E") + BL.CLS_Template_Field_Collection.getTemplateFields(book.TemplateId, "E")}
                f.Show()
                ' In the data rows, "2024-03" matches both documents' dates, the filter "usuario =
                ' 'demo'" alone keeps only 1, and adding "papel" then finds nothing, since only
                ' document 2 matches it.
                Search(f, caption, value)
                Assert.Equal(expected, Found(f))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ImportMatchesValuesByFieldNameAndLeavesTheKeysNew()
        ' Signed in as "otro", so the imported usuario comes from the current user rather than
        ' from the source row.
        Using ui As New Ui("otro")
            Dim doc As New BL.CLS_Book_Document(New BL.CLS_Book().GetBook(1))
            doc.ImportDocument(6, 1)
            Dim hdr = doc.dtEnc.Rows(0)
            Assert.Equal({"S001", "Abarrotes del Sur", "otro"}, {hdr("CLIENTE"), hdr("NOMBRE"), hdr("usuario")})
            Assert.Equal({2.0, 1.0}, {hdr("DESCUENTO"), hdr("PEDIDO_ORIGEN")})
            ' The keys CVE_ENC, NUM_DOC and IDDET stay DBNull, so saving creates new rows instead
            ' of overwriting the source.
            Assert.True(IsDBNull(hdr("CVE_ENC")) AndAlso IsDBNull(hdr("NUM_DOC")))
            Dim det = doc.dtDet.Rows.Cast(Of DataRow)().Single()
            Assert.Equal({"Folder", "14"}, {CStr(det("DESCRIPCION")), CStr(det("IMPORTE"))})
            Assert.True(IsDBNull(det("IDDET")) AndAlso IsDBNull(det("CVE_ENC")))
            ' The second argument is the document number; a missing number raises an exception
            ' with this message.
            Dim ex = Record.Exception(Sub() doc.ImportDocument(6, 9))
            Assert.Equal("El documento 9 a importar no existe.", ex.Message)
        End Using
    End Sub

End Class
