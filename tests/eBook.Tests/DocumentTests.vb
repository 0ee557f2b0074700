' A document's life in CTRL_BookCapture, run through the example's window.
Imports System.Reflection
Imports DevExpress.XtraBars
Imports LORVAVEX.MINETRA.WinForms.eBOOK
Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>
''' Each test drives a CTRL_BookCapture opened through the Ui helper. It checks what the screen
''' shows, the messages collected in ui.Messages and the rows read back with SqlHelper. In the
''' fixture data, documents 1 and 2 exist, so PedidosENC starts with two rows.
''' </summary>
Public Class DocumentTests

    ''' <summary>Types into the number box and tabs out of it.</summary>
    Private Shared Sub Load(c As CTRL_BookCapture, number As String)
        ' The number box must be the active control before SelectNextControl moves focus on. That
        ' way the document is loaded by leaving the box, the same path a user takes, rather than
        ' by calling a load method.
        c.txtNumDoc.Focus()
        c.txtNumDoc.Text = number
        ' The arguments mean: move forward, stop only on tab stops, include nested controls, and
        ' wrap around at the end.
        c.SelectNextControl(c.txtNumDoc, True, True, True, True)
        Ui.Pump(100)
    End Sub

    ''' <summary>A key pressed in the focused control, as Windows Forms passes it on.</summary>
    Private Shared Sub Press(target As Control, keys As Keys)
        ' Shortcuts that carry Control or Alt are routed through ProcessCmdKey, as Windows Forms
        ' does before KeyDown. Plain keys go straight to OnKeyDown. For example, Keys.F4 takes the
        ' OnKeyDown branch and Keys.Control Or Keys.N takes ProcessCmdKey.
        Dim name = If((keys And (Keys.Control Or Keys.Alt)) <> Keys.None, "ProcessCmdKey", "OnKeyDown")
        ' Both methods are protected members of Control, so they can only be reached by reflection
        ' with NonPublic and Instance.
        Dim m = GetType(Control).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance)
        ' ProcessCmdKey takes a Message and the key data. The message is built as WM_KEYDOWN
        ' (&H100) for the target's handle, and reading Handle creates that handle if it does not
        ' exist yet.
        m.Invoke(target, If(name = "OnKeyDown", {New KeyEventArgs(keys)}, {Message.Create(target.Handle, &H100, IntPtr.Zero, IntPtr.Zero), keys}))
        Ui.Pump(100)
    End Sub

    ''' <summary>
    ''' Single throws when no header control, or more than one, has the given FieldName. A mistyped
    ''' field name therefore fails the test here instead of returning a wrong editor.
    ''' </summary>
    Private Shared Function Editor(c As CTRL_BookCapture, field As String) As TextBox
        Dim b = c.objDocumentUI.HeaderPanel.Controls.OfType(Of CTRL_BASE)().Single(Function(x) x.Field.FieldName = field)
        Return b.Editor.Controls.OfType(Of TextBox)().First()
    End Function

    Private Shared Function Scalar(sql As String, ParamArray values() As Object) As Object
        Return SqlHelper.ExecuteScalar(sql, values)
    End Function

    ''' <summary>
    ''' The grid's new-row line is skipped, so a blank document yields an empty array rather than
    ''' one empty string.
    ''' </summary>
    Private Shared Function GridTexts(c As CTRL_BookCapture) As String()
        Return c.dgvDetail.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).Select(Function(r) CStr(r.Cells("DESCRIPCION").Value)).ToArray()
    End Function

    <Fact>
    Public Sub LoadsTheTypedDocumentAndPreparesANewOneWhenBlank()
        Using ui As New Ui()
            Dim c = ui.OpenBook(1).BookCapture
            ' Document 1 loads a header, two detail lines and a totals row. In that row IMPORTE
            ' sums to 375 and CANTIDAD stays DBNull.
            Load(c, "1")
            Assert.Equal("Comercial del Norte", Editor(c, "NOMBRE").Text)
            Assert.Equal({"Cuaderno profesional", "Bolígrafo azul"}, GridTexts(c))
            Dim totals = CType(c.dgvSummatories.DataSource, DataTable).Rows(0)
            ' DBNull is mapped to Nothing so that the two-element array can be compared in one
            ' assertion.
            Assert.Equal({375.0, Nothing}, {totals("IMPORTE"), If(IsDBNull(totals("CANTIDAD")), Nothing, totals("CANTIDAD"))})
            Assert.True(c.picEdit.Visible)
            Assert.Equal("Capturado por demo", c.lblDocumentInformation.Text)

            ' A blank number prepares a new document. The editors and grid are emptied, and the
            ' new header row already carries the logged-in user, demo.
            Load(c, "")
            Assert.Equal("", Editor(c, "NOMBRE").Text)
            Assert.Empty(GridTexts(c))
            Assert.Equal("demo", c.BookDataset.dtEnc.Rows(0)("usuario"))
            Assert.Empty(ui.Messages)
        End Using
    End Sub

    ''' <summary>With DocumentosLibro (8) and not Admin_CatalogosGenerales (0) a user finds his own documents only.</summary>
    <Theory>
    <InlineData("demo", "8", "2", False)>
    <InlineData("demo", "0,8", "2", True)>
    <InlineData("otro", "8", "2", True)>
    <InlineData("demo", "", "2", True)>
    <InlineData("demo", "0", "99", False)>
    Public Sub FindsOnlyTheDocumentsTheUserMaySee(login As String, permisos As String, number As String, found As Boolean)
        ' With only permission 8, demo cannot find document 2. Adding permission 0, logging in as
        ' otro, or having no permissions at all each finds it. Number 99 is missing even with 0.
        ' On a miss the box is cleared and exactly one message is shown.
        Using ui As New Ui(login, permisos)
            Dim c = ui.OpenBook(1).BookCapture
            Load(c, number)
            Assert.Equal(If(found, number, ""), c.txtNumDoc.Text)
            Assert.Equal(If(found, {}, {"El documento seleccionado no existe"}), ui.Messages.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub F4ListsTheUsersDocumentsAndLoadsTheChosenOne()
        Using ui As New Ui()
            Dim c = ui.OpenBook(1).BookCapture
            Dim listed As String() = Nothing, headers As String() = Nothing
            ' The lookup dialog is shown modally, so its grid's first column and headers are
            ' recorded inside the callback. The callback then clicks Aceptar, which returns the
            ' highlighted folio.
            ui.OnDialog = Sub(f)
                              Dim grid = f.Controls.OfType(Of DataGridView)().Single()
                              listed = grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(0).FormattedValue)).ToArray()
                              headers = grid.Columns.Cast(Of DataGridViewColumn)().Select(Function(col) col.HeaderText).ToArray()
                              f.Controls.OfType(Of FlowLayoutPanel)().Single().Controls.OfType(Of Button)().Single(Function(b) b.Text = "Aceptar").PerformClick()
                          End Sub
            c.txtNumDoc.Focus()
            Press(c.txtNumDoc, Keys.F4)
            ' Only folio 1 is listed: the F4 list leaves out document 2 for this user.
            Assert.Equal({"1"}, listed)
            Assert.Equal({"Folio", "Cliente", "Nombre del cliente", "Fecha del pedido"}, headers)
            Assert.Equal("1", c.txtNumDoc.Text)
            Assert.Equal("Comercial del Norte", Editor(c, "NOMBRE").Text)
        End Using
    End Sub

    <Fact>
    Public Sub CtrlNClearsTheScreenAfterTheBeforeNewEvent()
        Using ui As New Ui()
            ' This adds a special event of type 3 for book 1. It names
            ' eBookExample.Program.Confirm and passes the question text as its parameter, and the
            ' test shows that question appearing before the screen is cleared.
            SqlHelper.ExecuteNonQuery("INSERT INTO eBookSpecialEvents (BookId, EventTypeId, xBookDelegateName, InParameters) VALUES (1, 3, 'eBookExample.Program.Confirm', '¿Nuevo?')")
            Dim c = ui.OpenBook(1).BookCapture
            Load(c, "1")
            ' Messages from loading are dropped so that only what Ctrl+N produces is compared.
            ui.Messages.Clear()
            c.txtNumDoc.Focus()
            Press(c.txtNumDoc, Keys.Control Or Keys.N)
            Assert.Equal({"¿Nuevo?"}, ui.Messages)
            Assert.Equal("", c.txtNumDoc.Text)
            Assert.Equal("", Editor(c, "NOMBRE").Text)
            Assert.Empty(GridTexts(c))
        End Using
    End Sub

    ''' <summary>Book 1's screen on a new document, the client's name typed.</summary>
    Private Shared Function NewOrder(ui As Ui) As CTRL_BookCapture
        Dim c = ui.OpenBook(1).BookCapture
        Ui.Click(Editor(c, "NOMBRE"))
        Ui.Input("type Cliente")
        Return c
    End Function

    ''' <summary>Detail rows typed one after another with Tab are all saved, with the next number and their formulas.</summary>
    <Fact>
    Public Sub CtrlGSavesANewDocumentWithTheNextNumberAndItsFormulas()
        Using ui As New Ui()
            Dim c = NewOrder(ui)
            Ui.ClickCell(c.dgvDetail, "DESCRIPCION", 0)
            ' Each detail line is entered as description, quantity and price. The double Tab steps
            ' past the remaining column onto the next line. Lapiz comes to 4 × 2.5 = 10 and Sobres
            ' to 5 × 3 = 15, which is 25 in total. The new number is 3 because documents 1 and 2
            ' already exist.
            Ui.Input("type Lapiz", "key Tab", "type 4", "key Tab", "type 2.5", "key Tab Tab", "type Sobres", "key Tab", "type 5", "key Tab", "type 3", "key ctrl+g")
            Assert.Equal({"Documento grabado correctamente."}, ui.Messages)
            Assert.Equal("3", c.txtNumDoc.Text)
            Assert.Equal("demo", Scalar("SELECT usuario FROM PedidosENC WHERE NUM_DOC = 3 AND NOMBRE = 'Cliente'"))
            Assert.Equal("Lapiz 10.0,Sobres 15.0", Scalar("SELECT GROUP_CONCAT(DESCRIPCION || ' ' || IMPORTE) FROM PedidosDET d JOIN PedidosENC e ON e.CVE_ENC = d.CVE_ENC WHERE e.NUM_DOC = 3"))
            Assert.Equal(25.0, CDbl(CType(c.dgvSummatories.DataSource, DataTable).Rows(0)("IMPORTE")))
            ' The save also writes exactly one Bitacora row that names document 3.
            Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM Bitacora WHERE Text LIKE '%Graba el documento [3]%'"))
        End Using
    End Sub

    <Fact>
    Public Sub ACommandKeyDoesItsJobAndTypesNothing()
        Using ui As New Ui()
            Dim c = ui.OpenBook(1).BookCapture
            Ui.Click(c.txtNumDoc)
            Ui.Input("type 1", "key Tab")
            Ui.Click(Editor(c, "NOMBRE"))
            ' End and Ctrl+G are sent in a single input. An unchanged name proves that the G of
            ' the shortcut was not typed into the editor.
            Ui.Input("key End ctrl+g")
            Assert.Equal({"Documento grabado correctamente."}, ui.Messages)
            Assert.Equal("Comercial del Norte", Editor(c, "NOMBRE").Text)
        End Using
    End Sub

    <Fact>
    Public Sub ADetailValueThatCannotBeTakenStopsTheSave()
        Using ui As New Ui()
            Dim c = NewOrder(ui)
            Ui.ClickCell(c.dgvDetail, "CANTIDAD", 0)
            ' "muchos" cannot be taken by the numeric CANTIDAD column. The save is refused with
            ' one message, and PedidosENC keeps its two rows.
            Ui.Input("type muchos", "key ctrl+g")
            Assert.Equal({"El detalle tiene un valor no válido; corríjalo antes de grabar."}, ui.Messages)
            Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM PedidosENC"))
        End Using
    End Sub

    ''' <summary>A row chosen by its header goes with Delete; Enter and Down step onto the new-row line, where the save finds the cursor.</summary>
    <Fact>
    Public Sub ARowChosenByItsHeaderIsDeletedAndTheSavedGridKeepsOneNewRowLine()
        Using ui As New Ui()
            Dim c = ui.OpenBook(1).BookCapture
            Load(c, "1")
            Dim g = c.dgvDetail
            ' A Nothing column clicks the row header of row 1, the second line, which selects the
            ' whole row so that Delete removes it. The total falls from 375 to 255.
            Ui.ClickCell(g, Nothing, 1)
            Ui.Input("key Delete")
            Assert.Equal(255.0, CDbl(CType(c.dgvSummatories.DataSource, DataTable).Rows(0)("IMPORTE")))
            Ui.ClickCell(g, "CANTIDAD", 0)
            Ui.Input("type 12", "key Return", "key Down", "key ctrl+g")
            Assert.Equal({"Documento grabado correctamente."}, ui.Messages)
            Assert.Equal("Cuaderno profesional 306.0", Scalar("SELECT GROUP_CONCAT(DESCRIPCION || ' ' || IMPORTE) FROM PedidosDET WHERE CVE_ENC = 1"))
            Assert.Equal({"Cuaderno profesional"}, GridTexts(c))
            ' After the grid is reloaded it holds the one saved line plus a single new-row line.
            Assert.True(g.Rows(1).IsNewRow)
            ' A click on the reloaded grid must still be accepted after the save.
            Ui.ClickCell(g, "PRECIO", 0)
        End Using
    End Sub

    <Fact>
    Public Sub AMissingMandatoryFieldStopsTheSave()
        Using ui As New Ui()
            Dim c = ui.OpenBook(1).BookCapture
            Load(c, "")
            ' The row is added straight to dtDet with an empty description, bypassing the grid.
            ' That lets the mandatory check report the header field and the detail field with its
            ' row number.
            c.BookDataset.dtDet.Rows.Add(Nothing, Nothing, Nothing, 1.0, 1.0)
            c.SaveBarButtonItem.PerformClick()
            Ui.Pump(100)
            Assert.Equal({"Los siguientes campos son obligatorios: Nombre del cliente, Descripción (renglón 1)"}, ui.Messages)
            Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM PedidosENC"))
        End Using
    End Sub

    ''' <summary>Only the creator, or Admin_CatalogosGenerales, may change or delete a document.</summary>
    <Theory>
    <InlineData("otro", "", "SaveBarButtonItem", "El documento pertenece a otra persona y no puede ser alterado. Favor de revisar el permiso TODOS LOS DOCUMENTOS con su administrador.")>
    <InlineData("otro", "", "DeleteDocumentBarButtonItem", "El documento pertenece a otra persona y no puede ser alterado")>
    <InlineData("otro", "0", "SaveBarButtonItem", "Documento grabado correctamente.")>
    <InlineData("demo", "8", "SaveBarButtonItem", "Documento grabado correctamente.")>
    Public Sub OnlyTheOwnerOrAnAdministratorChangesADocument(login As String, permisos As String, item As String, message As String)
        Using ui As New Ui(login, permisos)
            Dim c = ui.OpenBook(1).BookCapture
            Load(c, "1")
            ' CallByName reads the bar-item property named by the test case, so one theory covers
            ' both Save and Delete. Documents owned by demo refuse otro unless otro holds
            ' permission 0. The row count stays 1 in every case, because a save updates the
            ' document and a refused delete removes nothing.
            CType(CallByName(c, item, CallType.Get), BarButtonItem).PerformClick()
            Ui.Pump(100)
            Assert.Equal({message}, ui.Messages)
            Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM PedidosENC WHERE NUM_DOC = 1"))
        End Using
    End Sub

    <Fact>
    Public Sub DeletesADocumentAfterBothQuestions()
        Using ui As New Ui()
            Dim c = ui.OpenBook(1).BookCapture
            Load(c, "1")
            ' Two Yes answers are queued. The first confirms the delete and the second overrides
            ' the warning that other documents reference this one through a help.
            ui.Answers.Enqueue(DialogResult.Yes) : ui.Answers.Enqueue(DialogResult.Yes)
            c.DeleteDocumentBarButtonItem.PerformClick()
            Ui.Pump(100)
            Assert.Equal({"¿Confirma que desea eliminar este documento?",
                          "Existen otros documentos que están haciendo referencia a este mediante una ayuda, ¿Desea eliminar de todos modos?",
                          "Documento eliminado correctamente"}, ui.Messages)
            ' Both the header row and its detail rows for CVE_ENC 1 must be gone.
            Assert.Equal(0L, Scalar("SELECT (SELECT COUNT(*) FROM PedidosENC WHERE CVE_ENC = 1) + (SELECT COUNT(*) FROM PedidosDET WHERE CVE_ENC = 1)"))
            Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM Bitacora WHERE Text LIKE '%borrado del documento [1]%'"))
            Assert.Equal("", c.txtNumDoc.Text)
            Assert.Equal("", Editor(c, "NOMBRE").Text)
        End Using
    End Sub

    ''' <summary>The example's --session: the session's book, document and stored filter (FILTER_PARM01 is the usuario).</summary>
    <Theory>
    <InlineData("1", "demo", "1")>
    <InlineData("1", "otro", "")>
    <InlineData("9", "demo", "")>
    Public Sub ASessionSetsTheBookTheDocumentAndTheFilter(session As String, usuario As String, shown As String)
        Using ui As New Ui("demo", "0")
            ' The stored filter parameter is set before the host is created, so the session reads
            ' it during start-up.
            SqlHelper.ExecuteNonQuery("UPDATE SessionVariables SET Value = @p0 WHERE Name = 'BOOK.FILTER_PARM01'", usuario)
            Dim host = eBookExample.Program.CreateHost({"--session", session, "1"})
            host.Show()
            Ui.Pump()
            Assert.Equal(shown, host.BookCapture.txtNumDoc.Text)
            ' The number box is locked whenever the session supplies a document, even when the
            ' filter hides that document. Only the missing book-9 case leaves it enabled.
            Assert.Equal(session = "9", host.BookCapture.txtNumDoc.Enabled)
            Assert.Equal(If(usuario = "otro", {"El documento seleccionado no existe"}, {}), ui.Messages.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub AMonthlyBookCapturesIntoTheTablesOfTheChosenMonth()
        Using ui As New Ui()
            ' The monthly book asks for a date in a modal frm_Fecha. The callback fixes the date
            ' and closes the form with OK, so the capture works on that month's tables, such as
            ' the one queried in the last assertion.
            ui.OnDialog = Sub(f)
                              CType(f, Forms.frm_Fecha).dtpDate.Value = #3/15/2024#
                              f.DialogResult = DialogResult.OK
                          End Sub
            Dim c = ui.OpenBook(5).BookCapture
            Load(c, "1")
            Assert.Equal("Comercial del Norte", Editor(c, "NOMBRE").Text)
            Load(c, "")
            Editor(c, "NOMBRE").Text = "Cliente del mes"
            c.SaveBarButtonItem.PerformClick()
            Ui.Pump(100)
            ' The new number in the monthly table follows that table's existing document 1.
            Assert.Equal("2", c.txtNumDoc.Text)
            Assert.Equal("Cliente del mes", Scalar("SELECT NOMBRE FROM dbENC03245 WHERE NUM_DOC = 2"))
        End Using
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub OneDocumentModeLocksTheNumberAndReadOnlyLocksTheEditors(readOnlyMode As Boolean)
        Using ui As New Ui()
            Dim host = eBookExample.HostForm.ForBook(1)
            Dim c = host.BookCapture
            ' These are set before Show, so the document is loaded and the screen locked as the
            ' control first appears.
            c.OnlyOneDocument = True
            c.DocumentNumber = 1
            c.ReadOnly = readOnlyMode
            host.Show()
            Ui.Pump()
            Assert.Equal("Comercial del Norte", Editor(c, "NOMBRE").Text)
            Assert.False(c.txtNumDoc.Enabled)
            Assert.Equal(BarItemVisibility.Never, c.NewDocumentBarButtonItem.Visibility)
            Assert.Equal(BarItemVisibility.Never, c.AdvancedSearchBarButtonItem.Visibility)
            Assert.Equal(Not readOnlyMode, c.SaveBarButtonItem.Enabled)
            Assert.Equal(Not readOnlyMode, c.DeleteDocumentBarButtonItem.Enabled)
            Assert.Equal(readOnlyMode, Editor(c, "NOMBRE").ReadOnly)
            Assert.Equal(readOnlyMode, c.dgvDetail.ReadOnly)
            c.SaveBarButtonItem.PerformClick()
            Ui.Pump(100)
            ' An editable one-document screen closes with OK after a successful save. In read-only
            ' mode the form stays visible.
            Assert.Equal(readOnlyMode, host.Visible)
            If Not readOnlyMode Then Assert.Equal(DialogResult.OK, host.DialogResult)
        End Using
    End Sub

    ''' <summary>A one-document screen closes only when the save wrote the document.</summary>
    <Theory>
    <InlineData("otro", "type 3", "El documento pertenece a otra persona y no puede ser alterado. Favor de revisar el permiso TODOS LOS DOCUMENTOS con su administrador.")>
    <InlineData("demo", "type muchos", "El detalle tiene un valor no válido; corríjalo antes de grabar.")>
    Public Sub AOneDocumentScreenStaysOpenWhenItsSaveWritesNothing(login As String, typed As String, message As String)
        ' Each case blocks the write: otro fails the ownership check, and demo typing "muchos"
        ' gives an invalid value. The form must stay open and SavedDocument must stay False.
        Using ui As New Ui(login, "")
            Dim host = eBookExample.HostForm.ForBook(1)
            Dim c = host.BookCapture
            c.OnlyOneDocument = True
            c.DocumentNumber = 1
            host.Show()
            Ui.Pump()
            Ui.ClickCell(c.dgvDetail, "CANTIDAD", 0)
            Ui.Input(typed, "key ctrl+g")
            Assert.Equal({message}, ui.Messages)
            Assert.True(host.Visible)
            Assert.False(c.SavedDocument)
        End Using
    End Sub

    <Fact>
    Public Sub ALinkedNumberOpensTheOtherBooksDocumentAsAChildBook()
        Using ui As New Ui("demo", "0")
            Dim c = ui.OpenBook(1).BookCapture
            Load(c, "1")
            Dim field = c.objDocumentUI.HeaderPanel.Controls.OfType(Of CTRL_NUMERO)().Single(Function(x) x.Field.FieldName = "PEDIDO_ORIGEN")
            Assert.Equal("Pedido de origen", field.lnkNumero.Text)
            Assert.IsType(Of CTRL_FIELDBASE)(field.lnkNumero.Parent)
            ' Setting the linked number to 2 makes the link open document 2 of the other book in a
            ' child screen.
            field.Editor.EditValue = 2.0
            Dim child As CTRL_BookCapture = Nothing
            ' The child opens modally, so the callback pumps to let it load, captures it and saves
            ' it so that it closes.
            ui.OnDialog = Sub(f)
                              Ui.Pump()
                              child = f.Controls.OfType(Of CTRL_BookCapture)().Single()
                              child.SaveBarButtonItem.PerformClick()
                          End Sub
            ' OnLinkClicked is protected, so a click is simulated by invoking it through
            ' reflection with the label's first link.
            GetType(LinkLabel).GetMethod("OnLinkClicked", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(field.lnkNumero, {New LinkLabelLinkClickedEventArgs(field.lnkNumero.Links(0))})
            Ui.Pump(100)
            Assert.Equal("2", child.txtNumDoc.Text)
            Assert.False(child.txtNumDoc.Enabled)
            Assert.Equal(2.0, field.Editor.EditValue)
            ' ClearLinkReferences empties the linked field's value.
            c.objDocumentUI.ClearLinkReferences()
            Assert.Null(field.Editor.EditValue)
        End Using
    End Sub

    ''' <summary>Book 6's link opens a new order: Aceptar saves it as the book's own save does (log row) and links it, only when it is valid.</summary>
    <Theory>
    <InlineData("", 2L)>
    <InlineData("Cliente ligado", 3L)>
    Public Sub ALinkedNewDocumentIsSavedAndLinkedOnlyWhenValid(name As String, orders As Long)
        Using ui As New Ui()
            ' This is the first header number field of book 6 whose LinkToBook is set. Its link
            ' opens a new order in the book it points to.
            Dim field = ui.OpenBook(6).BookCapture.objDocumentUI.HeaderPanel.Controls.OfType(Of CTRL_NUMERO)().Single(Function(x) x.Field.LinkToBook > 0)
            ui.OnDialog = Sub(f) f.BeginInvoke(Sub() ' its message box comes after this tick
                                                   Ui.Pump()
                                                   Dim child = f.Controls.OfType(Of CTRL_BookCapture)().Single()
                                                   Editor(child, "NOMBRE").Text = name
                                                   child.SaveBarButtonItem.PerformClick()
                                               End Sub)
            GetType(LinkLabel).GetMethod("OnLinkClicked", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(field.lnkNumero, {New LinkLabelLinkClickedEventArgs(field.lnkNumero.Links(0))})
            Ui.Pump(100)
            ' With an empty name the mandatory check refuses the save, so there are still 2
            ' orders, no log row and no link. With a name, order 3 is written, one log row is
            ' added, and 3.0 goes into the field. The expression orders − 2 gives the expected log
            ' count of 0 or 1.
            Assert.Equal(orders, Scalar("SELECT COUNT(*) FROM PedidosENC"))
            Assert.Equal(orders - 2, Scalar("SELECT COUNT(*) FROM Bitacora WHERE Text LIKE '%Graba el documento [3]%'"))
            Assert.Equal(If(name = "", Nothing, CObj(3.0)), field.Editor.EditValue)
        End Using
    End Sub

    ''' <summary>Each special event runs eBookExample.Program.Confirm, which asks "¿Seguro?"; the before-save answer decides.</summary>
    <Theory>
    <InlineData(1, DialogResult.Yes, 2, True)>
    <InlineData(19, DialogResult.No, 1, False)>
    <InlineData(19, DialogResult.Yes, 2, True)>
    <InlineData(2, DialogResult.No, 2, True)>
    Public Sub ASpecialEventRunsItsHandler(eventType As Integer, answer As DialogResult, messages As Integer, saved As Boolean)
        Using ui As New Ui()
            SqlHelper.ExecuteNonQuery("INSERT INTO eBookSpecialEvents (BookId, EventTypeId, xBookDelegateName, InParameters) VALUES (1, @p0, 'eBookExample.Program.Confirm', '¿Seguro?')", eventType)
            ' The answer is queued before the screen opens, because the handler asks its question
            ' during the save.
            ui.Answers.Enqueue(answer)
            Dim c = ui.OpenBook(1).BookCapture
            Load(c, "1")
            Editor(c, "NOMBRE").Text = "Cambiado"
            c.SaveBarButtonItem.PerformClick()
            Ui.Pump(100)
            Assert.Equal("¿Seguro?", ui.Messages(0))
            ' A count of 2 means the question plus the save message. Only event type 19, answered
            ' No, stops the save. Types 1 and 2 ask but save whatever the answer.
            Assert.Equal(messages, ui.Messages.Count)
            Assert.Equal(saved, "Cambiado".Equals(Scalar("SELECT NOMBRE FROM PedidosENC WHERE NUM_DOC = 1")))
        End Using
    End Sub

    ''' <summary>Detail formulas run first, then header formulas (a detail field there stands for its sum).</summary>
    <Theory>
    <InlineData("[IMPORTE]*0.1", 17.1)>
    <InlineData("[CANTIDAD]", 22.0)>
    <InlineData("IIF([URGENTE], 1, 2)", 1.0)>
    Public Sub FormulasAreCalculatedOnSave(formula As String, descuento As Double)
        Using ui As New Ui()
            SqlHelper.ExecuteNonQuery("UPDATE eBookTemplateFields SET Formula = @p0, CalculationOrder = 1 WHERE FieldName = 'DESCUENTO'", formula)
            Dim c = ui.OpenBook(1).BookCapture
            Load(c, "1")
            ' Document 1's first line becomes 2 × 25.5 = 51. Added to the other line's 120, that
            ' gives 171. The second line's quantity is 20, so CANTIDAD sums to 22. The URGENTE
            ' case yields 1, so the IIF takes its true branch for document 1.
            c.BookDataset.dtDet.Rows(0)("CANTIDAD") = 2.0
            c.SaveBarButtonItem.PerformClick()
            Ui.Pump(100)
            ' The last argument compares to 6 decimal places, which absorbs rounding in 171 × 0.1.
            Assert.Equal(descuento, CDbl(Scalar("SELECT DESCUENTO FROM PedidosENC WHERE NUM_DOC = 1")), 6)
            Assert.Equal(171.0, CDbl(CType(c.dgvSummatories.DataSource, DataTable).Rows(0)("IMPORTE")))
        End Using
    End Sub

End Class
