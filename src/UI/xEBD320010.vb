''' <summary>Picks one of a book's signature cycles.</summary>
Public Class xEBD320010
    Inherits Form

    Private ReadOnly grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
        .AllowUserToDeleteRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}

    ''' <summary>The cycles to choose from; NUM_DOC is the cycle's id.</summary>
    Public Property CicloDataTable As DataTable
    ''' <summary>The chosen cycle's NUM_DOC, after OK.</summary>
    Public Property CicloId As Integer

    Public Sub New()
        Dim buttons = Dialogs.SetUpDialog(Me, "Ciclos de firmas", New Size(480, 320), True, grid)
        AddHandler grid.CellDoubleClick, Sub() buttons.Item1.PerformClick()
        AddHandler buttons.Item1.Click, Sub()
                                            If grid.CurrentRow Is Nothing Then DialogResult = DialogResult.None : Return
                                            CicloId = CInt(DirectCast(grid.CurrentRow.DataBoundItem, DataRowView)("NUM_DOC"))
                                        End Sub
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        grid.DataSource = CicloDataTable
    End Sub
End Class
