Imports LORVAVEX.MINETRA.WinForms.eBOOK
Imports LORVAVEX.MINETRA.WinForms.eBOOK.Forms

Public Class PartCTests

    Private Shared Function Header(capture As CTRL_BookCapture, field As String) As Object
        Return capture.objDocumentUI.HeaderPanel.Controls.OfType(Of CTRL_BASE)().Single(Function(c) c.Field.FieldName = field).Editor.EditValue
    End Function

    Private Shared Sub ClickOk(form As Form)
        CType(form.Controls.Find("btnOK", True)(0), Button).PerformClick()
    End Sub

    <Fact>
    Public Sub ImportsADocumentOfAnotherBookAsANewOne()
        Using ui As New Ui()
            Dim capture = ui.OpenBook(1).BookCapture
            ui.OnDialog = Sub(f)
                              Dim frm = CType(f, EB140016)
                              frm.tscBooks.ComboBox.SelectedIndex = frm.tscBooks.Items.Cast(Of Object)().ToList().FindIndex(Function(b) b.Name = "PEDIDOS_SUCURSAL")
                              ClickOk(frm)
                          End Sub
            capture.ImportDocumentBarButtonItem.PerformClick()
            Ui.Pump()
            IO.File.AppendAllText("/tmp/C/diag.txt", vbLf & String.Join("|", ui.Messages))
            IO.File.AppendAllText("/tmp/C/diag.txt", vbLf & "CLIENTE=" & Convert.ToString(Header(capture, "CLIENTE")) & " grid rows=" & capture.dgvDetail.Rows.Count)
            Dim dt = CType(capture.objDocumentUI.HeaderTable, DataTable)
            IO.File.AppendAllText("/tmp/C/diag.txt", vbLf & "row CLIENTE=" & dt.Rows(0)("CLIENTE").ToString & " state=" & dt.Rows(0).RowState.ToString & " proposed=" & dt.Rows(0).HasVersion(DataRowVersion.Proposed))
        End Using
    End Sub

End Class
