Imports LORVAVEX.MINETRA.WinForms.eBOOK
Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>
''' Signing is driven through the book window, and the outcome is checked through the messages shown
''' and the rows written to eBookDocumentSignatures and Bitacora.
''' </summary>
Public Class SigningTests

    ''' <summary>Signs document 1 as login, typed into the number box, picking the cycle in row pick of xEBD320010 (-1 cancels); returns the messages shown.</summary>
    Private Shared Function Sign(ui As Ui, c As CTRL_BookCapture, login As String, Optional pick As Integer = 1) As String()
        ' Signing in again on every call lets different users act on the same open window.
        eBookExample.Program.SignIn({"--user", login, "--permisos", "0,8"})
        c.txtNumDoc.Focus()
        c.txtNumDoc.Text = "1"
        ' Moving focus from the number box to the detail grid loads document 1, and Pump(100) lets
        ' that load finish.
        c.dgvDetail.Focus()
        Ui.Pump(100)
        ' Clearing first makes the returned array hold only the messages of this signing.
        ui.Messages.Clear()
        ui.OnDialog = Sub(f)
                          Dim grid = f.Controls.OfType(Of DataGridView)().Single()
                          ' A pick of -1 presses CancelButton without selecting a row; a row index
                          ' the picker lacks throws.
                          If pick >= 0 Then grid.CurrentCell = grid.Rows(pick).Cells(0)
                          Call If(pick >= 0, f.AcceptButton, f.CancelButton).PerformClick()
                      End Sub
        c.SignDocBarButtonItem.PerformClick()
        ' No Pump follows, so only the boxes opened while the click runs are returned.
        Return ui.Messages.ToArray()
    End Function

    Private Shared Function Signatures() As String()
        ' Each row is joined with spaces, so "1 3 DEM 2" reads as document 1, group 3, initials
        ' DEM, cycle 2.
        Return SqlHelper.ExecuteDataTable("SELECT IdDocumento, GrupoFirmante, Iniciales, Ciclo FROM eBookDocumentSignatures ORDER BY NUM_DOC").Rows.
            Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray)).ToArray()
    End Function

    <Fact>
    Public Sub SignsTheTypedDocumentInThePickedCycleOnceAndLogsEachAttempt()
        Using ui As New Ui()
            Dim c = ui.OpenBook(1).BookCapture
            Assert.Equal(DevExpress.XtraBars.BarItemVisibility.Always, c.SignDocBarButtonItem.Visibility)
            Assert.Equal({"Ciclo de Firmas inválido.", "Proceso terminado exitosamente"}, Sign(ui, c, "demo", -1))
            Assert.Equal({"Proceso terminado exitosamente"}, Sign(ui, c, "demo"))
            Assert.Equal({"El usuario ya ha firmado este documento", "Proceso terminado exitosamente"}, Sign(ui, c, "demo"))
            ' Of three attempts only the second stores a signature, yet all three are logged.
            Assert.Equal({"1 3 DEM 2"}, Signatures())
            Assert.Equal(3L, SqlHelper.ExecuteDataTable("SELECT COUNT(*) FROM Bitacora WHERE Text LIKE '%Intenta firmar el documento [1].'").Rows(0)(0))
        End Using
    End Sub

    <Fact>
    Public Sub HierarchicalCycleTakesTheFirstGroupStillShortOfSignatures()
        Using ui As New Ui()
            ' One cycle is taken without the picker (a cancelled one would say so); group 1 needs DEM and JEF.
            SqlHelper.ExecuteNonQuery("DELETE FROM eBookSignatureCycles WHERE NUM_DOC = 2; INSERT INTO eBookSigners (GrupoId, Iniciales) VALUES (1, 'JEF')")
            Dim c = ui.OpenBook(1).BookCapture
            ' With one cycle left no picker opens, so -1 goes unused; group 2 accepts otro only
            ' after demo and jefe have both signed group 1.
            Assert.Equal("Proceso terminado exitosamente", Sign(ui, c, "demo", -1).Single())
            Assert.Equal("El usuario ya ha firmado este documento", Sign(ui, c, "demo", -1).First())
            Assert.Equal("No puede firmar este documento.", Sign(ui, c, "otro", -1).First())
            Assert.Equal("Proceso terminado exitosamente", Sign(ui, c, "jefe", -1).Single())
            Assert.Equal("No puede firmar este documento.", Sign(ui, c, "demo", -1).First())
            Assert.Equal("Proceso terminado exitosamente", Sign(ui, c, "otro", -1).Single())
            Assert.Equal({"1 1 DEM 1", "1 1 JEF 1", "1 2 OTR 1"}, Signatures())
        End Using
    End Sub

    <Fact>
    Public Sub NonHierarchicalCycleTakesTheFirstGroupListingTheUser()
        Using ui As New Ui()
            ' Adds group 4 with OTR to cycle 2 at hierarchy order 0.
            SqlHelper.ExecuteNonQuery("INSERT INTO eBookSignerGroups (NUM_DOC, CicloId, OrdenJerarquico) VALUES (4, 2, 0); INSERT INTO eBookSigners (GrupoId, Iniciales) VALUES (4, 'OTR')")
            Dim c = ui.OpenBook(1).BookCapture
            Assert.Equal("El usuario no puede firmar el documento.", Sign(ui, c, "jefe").First())
            Assert.Equal("Proceso terminado exitosamente", Sign(ui, c, "otro").Single())
            ' The signature names group 3 rather than the added group 4, so the first group
            ' listing OTR is taken.
            Assert.Equal({"1 3 OTR 2"}, Signatures())
        End Using
    End Sub

End Class
