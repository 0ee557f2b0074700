Imports System.IO
Imports ClosedXML.Excel
Imports LORVAVEX.MINETRA.WinForms.eBOOK
Imports LORVAVEX.MINETRA.WinForms.eBOOK.Forms
Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>
''' Exercises the capture ribbon options and the toolbar items: notes, reports, optional process,
''' task lists, formulas, key help, spreadsheet export and import, parameter substitution, agenda,
''' password and tool items. Dialogs are answered either through WhenShown, which polls a timer for
''' the next visible form of a given type, or through ui.OnDialog. Results are read from the
''' database, from the Bitacora table through Log, or from ui.Messages. OpenDocument loads a
''' document the way typing does, so change tracking and saving behave as they would for a user.
''' </summary>
Public Class RibbonOptionsTests

    ''' <summary>Opens the book and loads a document as a user does: types its number and leaves the box.</summary>
    Private Shared Function OpenDocument(ui As Ui, number As String) As CTRL_BookCapture
        Dim capture = ui.OpenBook(1).BookCapture
        ' Focusing the number box, setting its text and then moving focus to the grid makes the
        ' box lose focus, which is what loads the document.
        capture.txtNumDoc.Focus()
        capture.txtNumDoc.Text = number
        capture.dgvDetail.Focus()
        Ui.Pump()
        Return capture
    End Function

    ''' <summary>Runs act on the next shown form of type T (also one shown again) and closes it with result.</summary>
    Private Shared Sub WhenShown(Of T As Form)(act As Action(Of T), Optional result As DialogResult = DialogResult.Cancel)
        ' The timer ticks every 40 ms.
        Dim timer As New Timer With {.Interval = 40, .Enabled = True}
        AddHandler timer.Tick, Sub()
                                   ' Only a visible form counts, so a kept instance of the form
                                   ' that is hidden from an earlier show is skipped until it is
                                   ' shown again.
                                   Dim f = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(x) x.Visible)
                                   If f Is Nothing Then Return
                                   ' The timer is disposed before act runs, so act runs only once
                                   ' for each WhenShown call.
                                   timer.Dispose()
                                   act(f)
                                   ' Setting DialogResult closes the modal form and returns that
                                   ' result to the code that showed it.
                                   f.DialogResult = result
                               End Sub
    End Sub

    Private Shared Function Grid(f As Form) As DataGridView
        Return f.Controls.OfType(Of DataGridView)().Single()
    End Function

    Private Shared Function Log() As String()
        ' Ordering by Id returns the log texts in the order they were written.
        Return SqlHelper.ExecuteDataTable("SELECT Text FROM Bitacora ORDER BY Id").Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString).ToArray()
    End Function

    <Fact>
    Public Sub NotesAreAddedAndShownWhenTheKeptFormOpensAgain()
        Using ui As New Ui()
            Dim capture = OpenDocument(ui, "1")
            ' On the first show the test types a note in the editable box and accepts with OK.
            WhenShown(Of xEBN180021)(Sub(f)
                                         f.Controls.OfType(Of TextBox)().Single(Function(t) Not t.ReadOnly).Text = "Llamar al cliente"
                                         f.AcceptButton.PerformClick()
                                     End Sub, DialogResult.OK)
            capture.NotesBarButtonItem.PerformClick()
            Dim history = ""
            ' On the second show of the same kept form the test reads the read-only history, and
            ' the form closes with Cancel.
            WhenShown(Of xEBN180021)(Sub(f) history = f.Controls.OfType(Of TextBox)().Single(Function(t) t.ReadOnly).Text)
            capture.NotesBarButtonItem.PerformClick()
            ' The $ anchors the match, so the new note must be the last text in the history.
            Assert.Matches("demo: Llamar al cliente$", history)
            ' COUNT(*) comes back as a Long. Exactly one note is stored for order 1.
            Assert.Equal(1L, SqlHelper.ExecuteScalar("SELECT COUNT(*) FROM eBookNotes WHERE TableName = 'PedidosENC' AND DocumentNumber = 1"))
        End Using
    End Sub

    ''' <summary>
    ''' The first case has one report, which runs without a picker. The second case has two, and the
    ''' picker lists both; the test picks the second, Datos del pedido, which shows one row. The
    ''' third case has only a blank setting, which gives the message and no dialog.
    ''' </summary>
    <Theory>
    <InlineData("1", "", "Partidas del pedido", 2)>
    <InlineData("1", "2", "Datos del pedido", 1)>
    <InlineData(" ", "", "No existe un reporte configurado para este book.", 0)>
    Public Sub ReportsRunTheOnlyOneOrTheOneThatTheUserPicks(report1 As String, report2 As String, shown As String, rows As Integer)
        Using ui As New Ui()
            SqlHelper.ExecuteNonQuery("UPDATE eBooks SET Report1 = @p0, Report2 = @p1 WHERE Id = 1", report1, report2)
            Dim capture = OpenDocument(ui, "1")
            Dim choices As String() = {}, title = "", found = -1
            ui.OnDialog = Sub(f)
                              If f.Text = "Reportes Disponibles" Then
                                  Dim g = Grid(f)
                                  choices = g.Rows.Cast(Of DataGridViewRow)().Select(Function(r) r.Cells(1).Value.ToString).ToArray()
                                  ' Selecting row index 1 picks the second report before Aceptar
                                  ' is clicked.
                                  g.CurrentCell = g.Rows(1).Cells(0)
                                  f.Controls.OfType(Of FlowLayoutPanel)().Single().Controls.OfType(Of Button)().Single(Function(b) b.Text = "Aceptar").PerformClick()
                              Else
                                  title = f.Text
                                  ' The viewer's grid is counted to get the number of rows the
                                  ' report produced.
                                  found = f.Controls.OfType(Of CTRL_ReportViewer)().Single().Controls.OfType(Of DataGridView)().Single().Rows.Count
                                  f.Close()
                              End If
                          End Sub
            capture.ReportsBarButtonItem.PerformClick()
            If rows = 0 Then
                Assert.Equal({shown}, ui.Messages)
            Else
                ' With a single report no picker opens, so choices keeps its empty starting value.
                Assert.Equal(If(report2 = "", {}, {"Partidas del pedido", "Datos del pedido"}), choices)
                Assert.Equal(shown, title)
                Assert.Equal(rows, found)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Each case sets the process, loads a document number or none, and changes CLIENTE. The
    ''' expected outcome is a first message line, a log entry and the stored client.
    ''' </summary>
    <Theory>
    <InlineData("/bin/true", "1", "", "eBookCaptura: Book [PEDIDOS] Se manda a ejecutar el proceso [/bin/true --pedido 1].")>
    <InlineData("/no/such/program", "1", "El proceso especificado no se encuentra", "")>
    <InlineData(" ", "1", "Este book no tiene configurado ningún proceso opcional.", "")>
    <InlineData("/bin/true", "", "Los siguientes campos son obligatorios: Nombre del cliente", "")>
    Public Sub OptionalProcessSavesTheChangedDocumentAndRunsWithItsNumber(program As String, number As String, message As String, logged As String)
        Using ui As New Ui()
            SqlHelper.ExecuteNonQuery("UPDATE eBooks SET OptionalProcess = @p0 WHERE Id = 1", program)
            Dim capture = OpenDocument(ui, number)
            ' Changing the header makes the document dirty, so the option has something to save
            ' before it runs.
            capture.objDocumentUI.HeaderTable.Rows(0)("CLIENTE") = "C009"
            capture.OptionalProcessBarButtonItem.PerformClick()
            ' All messages are joined and only the first line is compared, trimmed.
            Assert.Equal(message, String.Join("", ui.Messages).Split(ControlChars.Lf)(0).Trim)
            ' Only a log text that contains "proceso" counts, and an empty string stands for no
            ' such entry.
            Assert.Equal(logged, If(Log().FirstOrDefault(Function(t) t.Contains("proceso")), ""))
            ' The change is saved whenever a process is configured and a document is loaded, even
            ' when the program does not exist. A blank process, or a new document that fails the
            ' required-field check, leaves C001 stored.
            Dim saved = program <> " " AndAlso number <> ""
            Assert.Equal(If(saved, "C009", "C001"), SqlHelper.ExecuteScalar("SELECT CLIENTE FROM PedidosENC WHERE NUM_DOC = 1"))
        End Using
    End Sub

    <Fact>
    Public Sub TaskListsRunTheirProcessesInOrderForTheDocument()
        Using ui As New Ui()
            ' Task list 2 gets one step that writes @NUM_DOC, which becomes 1, to tarea.txt in the
            ' working directory.
            SqlHelper.ExecuteNonQuery("INSERT INTO eBookTaskListProcesses (TaskListId, [Order], Process, Parameters) VALUES (2, 1, '/bin/sh', '-c ""echo @NUM_DOC > tarea.txt""')")
            SqlHelper.ExecuteNonQuery("UPDATE eBooks SET TaskList2 = 2 WHERE Id = 1")
            Dim capture = OpenDocument(ui, "1")
            capture.TaskListsBarButtonItem.PerformClick()
            Assert.Empty(ui.Messages)
            ' Each log text is cut at the first "[" at or after index 25, which keeps the list
            ' number and the command. The two [1] entries come from a list that this test does not
            ' insert.
            Assert.Equal({"[1]: se manda a ejecutar el proceso [/bin/true --pedido 1].", "[1]: se manda a ejecutar el proceso [/bin/echo pedido 1].",
                          "[2]: se manda a ejecutar el proceso [/bin/sh -c ""echo 1 > tarea.txt""]."}, Log().Select(Function(t) t.Substring(t.IndexOf("["c, 25))))
            ' The file holds the document number, so the step ran with @NUM_DOC replaced.
            Assert.Equal("1", File.ReadAllText("tarea.txt").Trim)
            File.Delete("tarea.txt")
        End Using
    End Sub

    <Fact>
    Public Sub FormulasListEveryFieldWithItsFormulaAndOrder()
        Using ui As New Ui()
            Dim capture = ui.OpenBook(1).BookCapture
            Dim rows As String() = {}
            ui.OnDialog = Sub(f)
                              ' Each grid row is flattened to its cell values joined by "|":
                              ' section, field name, description, calculation order and formula.
                              rows = Grid(f).Rows.Cast(Of DataGridViewRow)().Select(Function(r) String.Join("|", r.Cells.Cast(Of DataGridViewCell)().Select(Function(c) c.Value))).ToArray()
                              f.Close()
                          End Sub
            capture.FormulationsBarButtonItem.PerformClick()
            ' One row is expected for every field of template 1.
            Assert.Equal(CLng(SqlHelper.ExecuteScalar("SELECT COUNT(*) FROM eBookTemplateFields WHERE TemplateId = 1")), rows.LongLength)
            Assert.Contains("E|CLIENTE|Cliente|0|", rows)
            Assert.Contains("D|IMPORTE|Importe|1|[CANTIDAD]*[PRECIO]", rows)
        End Using
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("https://ejemplo.com/ayuda")>
    Public Sub KeyHelpListsTheKeysAndTheDocumentation(url As String)
        Using ui As New Ui()
            Dim capture = ui.OpenBook(1).BookCapture
            ' UrlDocumentation decides whether the help shows a link.
            capture.UrlDocumentation = url
            Dim keys = "", link As LinkLabel = Nothing
            ui.OnDialog = Sub(f)
                              Dim help = CType(f, EA100020)
                              keys = help.txtKeys.Text
                              link = help.lnkUrl
                              f.Close()
                          End Sub
            capture.KeyHelpBarButtonItem.PerformClick()
            For Each key In {"Ctrl+N", "Ctrl+R", "Alt+A", "Alt+L", "Alt+Z", "F4"}
                Assert.Contains(key, keys)
            Next
            ' The link is shown only when a URL is set, and its text is that URL.
            Assert.Equal(url <> "", link.Visible)
            Assert.Equal(url, link.Text)
        End Using
    End Sub

    <Fact>
    Public Sub DetailGoesToASpreadsheetAndComesBackEdited()
        Using ui As New Ui()
            Dim capture = OpenDocument(ui, "1")
            ' The export file name carries a variable part, so the new file is found as the one
            ' missing from this earlier listing.
            Dim before = Directory.GetFiles(Path.GetTempPath(), "eBookDetalle_*.xlsx")
            capture.ExportDetailToExcelBarButtonItem.PerformClick()
            Dim file = Directory.GetFiles(Path.GetTempPath(), "eBookDetalle_*.xlsx").Except(before).Single()
            ' The export enables the import option.
            Assert.True(capture.ImportDetailFromExcelBarButtonItem.Enabled)
            Using wb As New XLWorkbook(file)
                Assert.Equal("CANTIDAD", wb.Worksheet(1).Cell(1, 2).GetString())
                ' Row 2 is the first detail row, and column 2 is its quantity.
                wb.Worksheet(1).Cell(2, 2).Value = 4
                wb.Save()
            End Using
            capture.ImportDetailFromExcelBarButtonItem.PerformClick()
            ' The import disables the option again.
            Assert.False(capture.ImportDetailFromExcelBarButtonItem.Enabled)
            Dim rows = CType(capture.dgvDetail.DataSource, DataTable).Select("", "", DataViewRowState.CurrentRows)
            ' IMPORTE is recomputed from the imported quantity: 4 gives 102, so the price is 25.5.
            ' The second row keeps its 20 and 120.
            Assert.Equal({"Cuaderno profesional|4|102", "Bolígrafo azul|20|120"}, rows.Select(Function(r) String.Format("{0}|{1}|{2}", r("DESCRIPCION"), r("CANTIDAD"), r("IMPORTE"))))
            IO.File.Delete(file)
        End Using
    End Sub

    <Theory>
    <InlineData("cantidad|Descripcion|IDDET|OTRA", "3|Sobre|99|x", "Sobre|3||")>
    <InlineData("OTRA", "x", "El archivo no tiene columnas del detalle.")>
    <InlineData("CANTIDAD", "muchos", "ImportDetailDataFromTempExcel: 'muchos' no es un número.")>
    Public Sub SpreadsheetImportMatchesColumnsByName(header As String, values As String, expected As String)
        Using ui As New Ui()
            Dim capture = OpenDocument(ui, "1")
            Dim file = Path.Combine(Path.GetTempPath(), "eBookDetalle_prueba.xlsx")
            Using wb As New XLWorkbook()
                Dim ws = wb.Worksheets.Add("Hoja")
                ' Headers and values are paired by position. Index i places pair i in column i +
                ' 1.
                For Each item In header.Split("|"c).Zip(values.Split("|"c), Function(h, v) New With {h, v}).Select(Function(x, i) New With {x.h, x.v, i})
                    ws.Cell(1, item.i + 1).Value = item.h
                    ' Numeric texts are written as numbers and everything else as text, so
                    ' "muchos" reaches the importer as text.
                    ws.Cell(2, item.i + 1).Value = If(IsNumeric(item.v), XLCellValue.FromObject(CDbl(item.v)), item.v)
                Next
                wb.SaveAs(file)
            End Using
            Dim imported = capture.dgvDetail.ImportDetailDataFromTempExcel(file)
            Dim rows = CType(capture.dgvDetail.DataSource, DataTable).Select("", "", DataViewRowState.CurrentRows)
            If imported Then
                Assert.Equal({expected}, rows.Select(Function(r) String.Format("{0}|{1}|{2}|{3}", r("DESCRIPCION"), r("CANTIDAD"), r("IDDET"), r("PRECIO"))))
            Else
                Assert.Equal({expected}, ui.Messages)
                ' A refused import shows its message and leaves the two seeded rows in place.
                Assert.Equal(2, rows.Length)
            End If
            IO.File.Delete(file)
        End Using
    End Sub

    <Theory>
    <InlineData("a @num_doc b @NUM_DOC", " 7 ", "a 7 b 7")>
    <InlineData("--pedido", "7", "--pedido 7")>
    <InlineData("", "7", "7")>
    <InlineData(Nothing, Nothing, "0")>
    Public Sub ParseParametrosPutsTheNumberInPlaceOrAtTheEnd(parameters As String, number As String, expected As String)
        Assert.Equal(expected, LORVAVEX.PROCNASA.Funciones.parseParametros(parameters, number))
    End Sub

    <Fact>
    Public Sub ToolbarAgendaKeepsTheUsersOwnRows()
        Using ui As New Ui()
            ' Another user's row is inserted so the dialog has a foreign row to leave out.
            SqlHelper.ExecuteNonQuery("INSERT INTO Agenda (Usuario, Fecha, Asunto) VALUES ('otro', '2024-03-01', 'Ajena')")
            Dim tools As New XtraMinetraToolBar
            Dim shown As String() = {}
            ui.OnDialog = Sub(f)
                              Dim dt = CType(CType(Grid(f).DataSource, BindingSource).DataSource, DataTable)
                              shown = dt.Rows.Cast(Of DataRow)().Select(Function(r) r("Asunto").ToString).ToArray()
                              ' The new row is added with no user, yet it is stored under demo,
                              ' the current user's login.
                              dt.Rows.Add(Nothing, "2024-03-08", "Visitar proveedor")
                              f.AcceptButton.PerformClick()
                          End Sub
            tools.bbtnAgenda.PerformClick()
            ' The dialog showed no rows, so the other user's row was not listed.
            Assert.Empty(shown)
            Assert.Equal("demo|2024-03-08|Visitar proveedor", SqlHelper.ExecuteScalar("SELECT Usuario || '|' || Fecha || '|' || Asunto FROM Agenda WHERE Usuario = 'demo'"))
        End Using
    End Sub

    <Theory>
    <InlineData("demo", "nueva", "nueva", "La contraseña se cambió.", "nueva")>
    <InlineData("mala", "nueva", "nueva", "La contraseña actual no es correcta.", "demo")>
    <InlineData("demo", "nueva", "otra", "La contraseña nueva y su confirmación no coinciden.", "demo")>
    Public Sub ToolbarPasswordChangesTheUsersPassword(current As String, password As String, confirm As String, message As String, stored As String)
        Using ui As New Ui()
            ui.OnDialog = Sub(f)
                              Dim boxes = f.Controls.OfType(Of TextBox)().ToArray()
                              ' The three boxes are taken in control order as current password,
                              ' new password and confirmation.
                              boxes(0).Text = current : boxes(1).Text = password : boxes(2).Text = confirm
                              ' Clicked after the watcher's turn, which then answers the message box.
                              f.BeginInvoke(New Action(Sub()
                                                           f.AcceptButton.PerformClick()
                                                           ' Cancel closes the dialog after the accept click
                                                           ' has run.
                                                           f.DialogResult = DialogResult.Cancel
                                                       End Sub))
                          End Sub
            Dim tools As New XtraMinetraToolBar
            tools.bbtnPassword.PerformClick()
            Assert.Equal({message}, ui.Messages)
            ' The stored password changes only in the first case and stays as seeded when the
            ' change is refused.
            Assert.Equal(stored, SqlHelper.ExecuteScalar("SELECT Password FROM Users WHERE Login = 'demo'"))
        End Using
    End Sub

    <Theory>
    <InlineData("bbtnSoporte", "Soporte técnico: soporte@ejemplo.com")>
    <InlineData("bbtnCalculadora", "")>
    Public Sub ToolbarToolsComeFromTheHostsConfiguration(item As String, message As String)
        Using ui As New Ui()
            Dim tools As New XtraMinetraToolBar
            ' The item is read by name as a public field of the toolbar. Soporte shows its
            ' message, and the calculator shows none.
            CType(GetType(XtraMinetraToolBar).GetField(item).GetValue(tools), DevExpress.XtraBars.BarButtonItem).PerformClick()
            Assert.Equal(message, String.Join("", ui.Messages))
        End Using
    End Sub

End Class
