Imports DevExpress.XtraLayout
Imports LORVAVEX.MINETRA.WinForms.eBOOK
Imports LORVAVEX.MINETRA.WinForms.eBOOK.Controls
Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>
''' Drives the integrator screen opened on an order and checks that its tabbed pages load lazily and
''' that one save stores all of their edits together or none of them. Open and ShowPage wait up to
''' ten seconds for the general book or a page editor to exist. Field searches the control tree for
''' an editor by its field name, AddContact adds a row to the contacts list, and Stored reads the
''' three values that a save can change. Each test starts from the same seeded order 1 and client
''' C001, so the unchanged state is a fixed Stored string for every refused or failed save.
''' </summary>
Public Class IntegratorCaptureTests

    ''' <summary>Opens the integrator on a document (1 unless told) as the example's start command does and waits for the general book.</summary>
    Private Shared Function Open(Optional document As Integer = 1) As eBookExample.HostForm
        ' The "PEDIDO_CLIENTE" key is the same Key that the first test gives its layout row, so
        ' that stored layout applies to this host.
        Dim host = eBookExample.HostForm.ForIntegrator("PEDIDO_CLIENTE", document)
        host.Show()
        ' The loop stops once the general book exists or ten seconds have passed. On a timeout the
        ' host is still returned, and the caller fails on its next use of the book instead of
        ' hanging.
        Dim until = Now.AddSeconds(10)
        Do : Ui.Pump(100) : Loop Until host.Integrator.CtrL_BookCapture1 IsNot Nothing OrElse Now > until
        Return host
    End Function

    Private Shared Function Tabs(host As eBookExample.HostForm) As TabbedControlGroup
        ' The tab group is found by the same name that the stored layout XML uses, so the page
        ' order read here is the one that layout produced.
        Return DirectCast(host.Integrator.CtrL_BookCapture1.GeneralLayoutControl.Items.FindByName("GeneralIntegratorPages"), TabbedControlGroup)
    End Function

    ''' <summary>Shows the page's tab and waits for its editor.</summary>
    Private Shared Function ShowPage(host As eBookExample.HostForm, name As String) As Control
        ' Single throws when no page, or more than one page, carries the caption. The cast
        ' requires every tab page to be an IntegratorPage.
        Dim page = DirectCast(Tabs(host).TabPages.Single(Function(p) p.Text = name), CTRL_IntegratorCapture.IntegratorPage)
        ' Selecting the tab is what gets the page its editor. Until then Editor stays Nothing, as
        ' the first test checks for every page right after opening.
        Tabs(host).SelectedTabPage = page
        Dim until = Now.AddSeconds(10)
        ' On a timeout the returned editor is Nothing.
        Do : Ui.Pump(100) : Loop Until page.Editor IsNot Nothing OrElse Now > until
        Return page.Editor
    End Function

    Private Shared Function Field(parent As Control, name As String) As CTRL_BASE
        ' A book capture keeps its header editors under objDocumentUI.HeaderPanel, so the search
        ' starts there and not at the capture itself.
        If TypeOf parent Is CTRL_BookCapture Then parent = DirectCast(parent, CTRL_BookCapture).objDocumentUI.HeaderPanel
        For Each c As Control In parent.Controls
            ' The search is depth-first. A CTRL_BASE with the wanted field name is returned at
            ' once, and any other control, CTRL_BASE or not, has its children searched. The first
            ' match in control order therefore wins.
            Dim found = If(TypeOf c Is CTRL_BASE AndAlso DirectCast(c, CTRL_BASE).Field.FieldName = name, DirectCast(c, CTRL_BASE), Field(c, name))
            If found IsNot Nothing Then Return found
        Next
        ' Nothing is returned when no descendant matches, so a caller's .Editor access then
        ' throws.
        Return Nothing
    End Function

    ''' <summary>Agregar on the list page, the contact typed, and Aceptar unless the row stays in edition.</summary>
    Private Shared Sub AddContact(list As TabularBookXtraUserControl, name As String, Optional accept As Boolean = True)
        list.tsbAdd.PerformClick()
        Field(list, "CONTACTO").Editor.EditValue = name
        ' The accept button is looked up by name on the same tool strip as the add button. With
        ' accept False the new row stays in edition, which one save test needs for its "finish the
        ' page first" message.
        If accept Then list.tsbAdd.Owner.Items("tsbAccept").PerformClick()
    End Sub

    Private Shared Function Stored() As String
        ' Joins order 1's discount, client C001's RFC and C001's contact names with "|".
        ' GROUP_CONCAT separates the names with commas, in the order the database returns them.
        Return String.Join("|", SqlHelper.ExecuteScalar("SELECT DESCUENTO FROM PedidosENC WHERE NUM_DOC = 1"),
                           SqlHelper.ExecuteScalar("SELECT RFC FROM ClientesENC WHERE CLIENTE = 'C001'"),
                           SqlHelper.ExecuteScalar("SELECT GROUP_CONCAT(CONTACTO) FROM ContactosENC WHERE CLIENTE = 'C001'"))
    End Function

    ''' <summary>
    ''' The inserted layout names three of the four pages and selects the details group. The test
    ''' checks the tab order and the initial tab that follow from it, checks that no page has an
    ''' editor before it is shown, and checks that one save writes header, client and contact edits.
    ''' </summary>
    <Fact>
    Public Sub OpensLoadsEachPageOnItsFirstShowAndSavesEverythingInOneGo()
        Using ui As New Ui()
            SqlHelper.ExecuteNonQuery("INSERT INTO eBookControlsLayouts (FormName, ControlName, [Key], LayoutXml) VALUES ('HostForm', 'GeneralLayoutControl', 'PEDIDO_CLIENTE', @p0)",
                "<Layout><TabbedGroup Name='GeneralIntegratorPages' Selected='GeneralDetailsGroup'><Page Name='PedidosGroup'/><Page Name='GeneralDetailsGroup'/><Page Name='ClienteGroup'/></TabbedGroup></Layout>")
            Dim host = Open()
            Dim book = host.Integrator.CtrL_BookCapture1
            ' The stored layout puts Pedidos first; Contactos, which it lacks, goes back to its configured place.
            Assert.Equal({"Pedidos", "Contactos", "Detalles", "Cliente"}, Tabs(host).TabPages.Select(Function(p) p.Text))
            ' Exactly one process button is expected, inside the first child container of the
            ' screen's dock panels.
            Assert.Equal({"Ejecutar proceso"}, host.Integrator.Controls.OfType(Of DevExpress.XtraBars.Docking.DockPanel)().SelectMany(Function(p) p.Controls(0).Controls.Cast(Of Control)).Select(Function(b) b.Text))
            Assert.Equal("Detalles", Tabs(host).SelectedTabPage.Text)
            Assert.All(Tabs(host).TabPages.OfType(Of CTRL_IntegratorCapture.IntegratorPage)(), Sub(p) Assert.Null(p.Editor))

            ' The Cliente page is a book capture on document 1, and its relational field CLIENTE
            ' comes read-only.
            Dim client = DirectCast(ShowPage(host, "Cliente"), CTRL_BookCapture)
            Assert.Equal("1", client.txtNumDoc.Text)
            Assert.True(Field(client, "CLIENTE").Editor.Properties.ReadOnly)
            Dim contacts = DirectCast(ShowPage(host, "Contactos"), TabularBookXtraUserControl)
            Assert.Equal({"Ana Ruiz"}, contacts.BookDataset.HeaderTable.Rows.Cast(Of DataRow).Select(Function(r) r("CONTACTO")))
            ' Pedidos is a plain grid over a DataTable. Only order 1 is listed.
            Dim orders = ShowPage(host, "Pedidos").Controls.OfType(Of DataGridView)().Single()
            Assert.Equal({1}, DirectCast(orders.DataSource, DataTable).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("NUM_DOC"))))

            ' Three edits go to three different pages before a single save.
            Field(book, "DESCUENTO").Editor.EditValue = 7.0
            Field(client, "RFC").Editor.EditValue = "XAXX010101000"
            AddContact(contacts, "Marta Gil")
            host.SaveItem.PerformClick()
            Ui.Pump()
            Assert.Equal("Documento grabado correctamente.", ui.Messages.Last())
            Assert.Equal("7|XAXX010101000|Ana Ruiz,Marta Gil", Stored())
            ' A successful save hides the host.
            Assert.False(host.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub ADetailRowTypedInTheGeneralBookIsSavedWithTheRest()
        Using ui As New Ui()
            Dim host = Open()
            ' Row index 2 is the new row below the two seeded detail rows.
            Ui.ClickCell(host.Integrator.CtrL_BookCapture1.dgvDetail, "DESCRIPCION", 2)
            ' The inputs type Sobres, then Tab to quantity 2, then Tab to price 3, and a last Tab
            ' leaves the row. IMPORTE becomes 2 × 3 = 6.
            Ui.Input("type Sobres", "key Tab", "type 2", "key Tab", "type 3", "key Tab")
            host.SaveItem.PerformClick()
            Ui.Pump()
            ' The two seeded amounts come first, then 6.0 from the typed row.
            Assert.Equal("255.0,120.0,6.0", SqlHelper.ExecuteScalar("SELECT GROUP_CONCAT(IMPORTE) FROM PedidosDET WHERE CVE_ENC = 1"))
        End Using
    End Sub

    ''' <summary>Document 0 is a new order, not saved yet: its button runs nothing and tells nothing.</summary>
    <Theory>
    <InlineData(1)>
    <InlineData(0)>
    Public Sub TheProcessButtonRunsItsProcessForASavedDocumentOnly(document As Integer)
        Using ui As New Ui()
            ' Each document gets its own mark file, made of this prefix followed by the document
            ' number.
            Dim mark = IO.Path.Combine(IO.Path.GetTempPath(), "ebook-process-")
            ' A leftover mark from an earlier run is removed, so File.Exists reflects only this
            ' run.
            IO.File.Delete(mark & document)
            ' @NUM_DOC in the parameters is replaced by the document number, so a run on document
            ' 1 touches ebook-process-1.
            SqlHelper.ExecuteNonQuery("UPDATE eBookProcessButtons SET Process = '/usr/bin/touch', Parameters = @p0", mark & "@NUM_DOC")
            Dim host = Open(document)
            Dim button = host.Integrator.Controls.OfType(Of DevExpress.XtraBars.Docking.DockPanel)().Single().Controls(0).Controls(0)
            DirectCast(button, Button).PerformClick()
            Ui.Pump(1000)
            ' The mark must exist for document 1 and must be absent for the unsaved document 0.
            Assert.Equal(document = 1, IO.File.Exists(mark & document))
            Assert.Empty(ui.Messages)
        End Using
    End Sub

    ''' <summary>GetFilter quotes the parent's values: a quote in them still finds the related rows and only those.</summary>
    <Fact>
    Public Sub ThePagesFindTheRowsOfAParentValueWithAQuote()
        Using ui As New Ui()
            ' Order 1's client now contains a single quote, so the pages' filters must carry a
            ' quoted value.
            SqlHelper.ExecuteNonQuery("UPDATE PedidosENC SET CLIENTE = 'O''Neil' WHERE NUM_DOC = 1")
            ' The row for client 'O' with contact 'Neil' is there so that only the exact value
            ' matches: the contacts page must list Kim alone.
            SqlHelper.ExecuteNonQuery("INSERT INTO ContactosENC (NUM_DOC, CLIENTE, CONTACTO) VALUES (3, 'O''Neil', 'Kim'), (4, 'O', 'Neil')")
            ' The O'Neil client record is document 2, so the Cliente page opens on number 2
            ' instead of 1.
            SqlHelper.ExecuteNonQuery("INSERT INTO ClientesENC (NUM_DOC, usuario, CLIENTE, RFC) VALUES (2, 'demo', 'O''Neil', 'ONE900101AAA')")
            Dim host = Open()
            Assert.Equal({"Kim"}, DirectCast(ShowPage(host, "Contactos"), TabularBookXtraUserControl).BookDataset.HeaderTable.Rows.Cast(Of DataRow).Select(Function(r) r("CONTACTO")))
            Assert.Equal("2", DirectCast(ShowPage(host, "Cliente"), CTRL_BookCapture).txtNumDoc.Text)
            Assert.Empty(ui.Messages)
        End Using
    End Sub

    ''' <summary>
    ''' The first two cases empty a header field, and the third leaves a new contact row in edition.
    ''' Each save must be refused with the given message, leave the named tab selected and store
    ''' nothing.
    ''' </summary>
    <Theory>
    <InlineData("CLIENTE", "Los campos padre relacionales no pueden estar vacios: [CLIENTE]", "Detalles")>
    <InlineData("NOMBRE", "Los siguientes campos son obligatorios: Nombre del cliente", "Detalles")>
    <InlineData("CONTACTO", "Primero finalice la captura de la página <Contactos del cliente>.", "Contactos")>
    Public Sub SaveRefusesEmptyParentKeysInvalidDocumentsAndAListInEdition(emptied As String, message As String, tab As String)
        Using ui As New Ui()
            Dim host = Open()
            Dim book = host.Integrator.CtrL_BookCapture1
            Dim contacts = DirectCast(ShowPage(host, "Contactos"), TabularBookXtraUserControl)
            ' The first tab is selected before saving, so the final selected tab shows where the
            ' refused save moved the user.
            Tabs(host).SelectedTabPageIndex = 0
            If emptied = "CONTACTO" Then AddContact(contacts, "Luz Mar", accept:=False) Else Field(book, emptied).Editor.EditValue = Nothing
            host.SaveItem.PerformClick()
            Ui.Pump()
            Assert.Equal(message, ui.Messages.Single())
            ' Header errors end on Detalles. The list in edition moves the selection to Contactos.
            Assert.Equal(tab, Tabs(host).SelectedTabPage.Text)
            Assert.True(host.Visible)
            ' These are the seeded values, unchanged.
            Assert.Equal("5|CNO800101AB1|Ana Ruiz", Stored())
        End Using
    End Sub

    ''' <summary>The general book refuses the save without an error: the transaction ends and the screen stays.</summary>
    <Fact>
    Public Sub ARefusedGeneralSaveEndsTheTransaction()
        Using ui As New Ui("otro", "")
            Dim host = Open()
            host.SaveItem.PerformClick()
            Ui.Pump()
            Assert.StartsWith("El documento pertenece a otra persona", ui.Messages.Single())
            ' No transaction is left started after the refusal.
            Assert.False(SqlHelper.CHKConnections.IsStarted)
            Assert.True(host.Visible)
        End Using
    End Sub

    ''' <summary>A failure in a page leaves nothing saved and the screen open; the next try saves every edit.</summary>
    <Fact>
    Public Sub AFailureInAPageLeavesNothingSaved()
        Using ui As New Ui()
            Dim host = Open()
            Ui.ClickCell(host.Integrator.CtrL_BookCapture1.dgvDetail, "DESCRIPCION", 2)
            Ui.Input("type Sobres", "key Tab", "type 2", "key Tab", "type 3", "key Tab")
            Field(host.Integrator.CtrL_BookCapture1, "DESCUENTO").Editor.EditValue = 7.0
            ' The client page is shown and edited before the contacts page, so both pages have
            ' pending edits when the save fails.
            Field(ShowPage(host, "Cliente"), "RFC").Editor.EditValue = "XAXX010101000"
            ' A contact without a name breaks the NOT NULL rule of its table.
            Dim contacts = DirectCast(ShowPage(host, "Contactos"), TabularBookXtraUserControl)
            AddContact(contacts, Nothing)
            host.SaveItem.PerformClick()
            Ui.Pump()
            ' The failure text starts with "Save: " followed by the database error, which names
            ' the NOT NULL rule.
            Assert.StartsWith("Save: ", ui.Messages.Last())
            Assert.Contains("NOT NULL", ui.Messages.Last())
            ' Neither the discount, the RFC nor the new contact is stored, and the detail row
            ' typed above is not stored either.
            Assert.Equal("5|CNO800101AB1|Ana Ruiz", Stored())
            Assert.True(host.Visible)

            ' Row 1 is the added contact, after the seeded one. Filling its name in the dataset
            ' lets the second save pass.
            contacts.BookDataset.HeaderTable.Rows(1)("CONTACTO") = "Luz Mar"
            host.SaveItem.PerformClick()
            Ui.Pump()
            Assert.Equal("Documento grabado correctamente.", ui.Messages.Last())
            Assert.Equal("7|XAXX010101000|Ana Ruiz,Luz Mar", Stored())
            ' The detail row typed before the failed save is still written by the second save.
            Assert.Equal("255.0,120.0,6.0", SqlHelper.ExecuteScalar("SELECT GROUP_CONCAT(IMPORTE) FROM PedidosDET WHERE CVE_ENC = 1"))
        End Using
    End Sub

End Class
