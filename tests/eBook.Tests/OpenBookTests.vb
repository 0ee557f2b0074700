Imports DevExpress.XtraLayout
Imports LORVAVEX.MINETRA.WinForms.eBOOK

''' <summary>
''' Opens seeded book 1 and checks how its header pages, hidden field, detail columns and summary
''' grid are laid out. A second test checks that an unknown or zero book id gives a message and
''' leaves the window hidden.
''' </summary>
Public Class OpenBookTests

    <Fact>
    Public Sub ShowsTheSeededBookPageByPage()
        Using ui As New Ui()
            Dim host = ui.OpenBook(1)
            Dim capture = host.BookCapture
            Assert.Empty(ui.Messages)
            Assert.Equal("CTRL_BookCapture", host.FormNameItem.Caption)

            Dim pages = capture.HeaderControlGroups
            ' The two header groups come in this order, and both sit inside a tabbed group.
            Assert.Equal({"General", "Adicionales"}, pages.Select(Function(p) p.Text))
            Assert.True(pages.All(Function(p) p.IsInTabbedGroup))
            Dim general = pages(0).Items.OfType(Of LayoutControlItem)().ToDictionary(Function(i) i.Name)
            ' The keys follow the layout item names. REFERENCIA is absent because it has no place
            ' on the page.
            Assert.Equal({"CLIENTELayoutControlItem", "NOMBRELayoutControlItem", "FECHALayoutControlItem", "DESCUENTOLayoutControlItem", "URGENTELayoutControlItem"}, general.Keys)
            ' The location and the caption colour come from the book's stored layout.
            Assert.Equal(New Point(100, 30), general("DESCUENTOLayoutControlItem").Location)
            Assert.Equal(Color.Red, general("NOMBRELayoutControlItem").AppearanceItemCaption.ForeColor)
            Assert.Equal("El nombre del cliente es obligatorio.", pages(0).Items.OfType(Of SimpleLabelItem)().Single().Text)

            ' The hidden field is bound with the others but has no place on the page.
            Dim hidden = capture.objDocumentUI.HeaderPanel.Controls.OfType(Of CTRL_BASE)().Single(Function(c) c.Field.FieldName = "REFERENCIA")
            Assert.Equal(1, hidden.Editor.DataBindings.Count)

            Dim columns = capture.dgvDetail.Columns.Cast(Of DataGridViewColumn)().ToList()
            Assert.Equal({"DESCRIPCION", "CANTIDAD", "PRECIO", "IMPORTE"}, columns.OfType(Of CLS_FieldTextBoxColumn)().Select(Function(c) c.DataPropertyName))
            ' IDDET is in the grid but its column is hidden.
            Assert.False(columns.Single(Function(c) c.DataPropertyName = "IDDET").Visible)
            Assert.True(capture.dgvSummatories.Visible)
            ' Only the Importe column of the summary grid has a header. The other columns have
            ' empty header texts.
            Assert.Equal({"Importe"}, capture.dgvSummatories.Columns.Cast(Of DataGridViewColumn)().Where(Function(c) c.HeaderText <> "").Select(Function(c) c.HeaderText))
            ' The summary grid is the last layout item of the details group.
            Assert.Same(capture.dgvSummatories, capture.DetailsControlGroup.Items.OfType(Of LayoutControlItem)().Last().Control)
        End Using
    End Sub

    ''' <summary>
    ''' Id 99 has no configuration, and id 0 counts as no id received. Both cases show the message
    ''' and leave the host hidden.
    ''' </summary>
    <Theory>
    <InlineData(99, "No encuentro la configuración del book 99")>
    <InlineData(0, "No recibí el id del book a capturar.")>
    Public Sub TellsWhenTheBookIsMissingAndClosesTheWindow(bookId As Integer, message As String)
        Using ui As New Ui()
            Dim host = ui.OpenBook(bookId)
            Assert.Equal(message, ui.Messages.First())
            Assert.False(host.Visible)
        End Using
    End Sub

End Class
