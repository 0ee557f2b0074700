' Small helpers shared by the dialogs: their buttons, their list grids and the books they offer.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess

Friend Module Dialogs

    ''' <summary>Adds a bottom bar with Aceptar (OK) and Cancelar (Cancel) to the form; returns both buttons.</summary>
    Friend Function AddOkCancel(form As Form, Optional withCancel As Boolean = True) As Tuple(Of Button, Button)
        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 36, .Padding = New Padding(4)}
        Dim ok As New Button With {.Text = "Aceptar", .DialogResult = DialogResult.OK, .Name = "btnOK"}
        Dim cancel As New Button With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .Name = "btnCancel", .Visible = withCancel}
        bar.Controls.Add(cancel)
        bar.Controls.Add(ok)
        form.Controls.Add(bar)
        form.AcceptButton = ok
        form.CancelButton = If(withCancel, cancel, ok)
        Return Tuple.Create(ok, cancel)
    End Function

    ''' <summary>Titles, sizes and centres the form, adds AddOkCancel's bar, then the controls; the last one fills the rest.</summary>
    Friend Function SetUpDialog(form As Form, text As String, size As Size, withCancel As Boolean, ParamArray controls As Control()) As Tuple(Of Button, Button)
        form.Text = text
        form.Size = size
        form.StartPosition = FormStartPosition.CenterParent
        Dim buttons = AddOkCancel(form, withCancel)
        form.Controls.AddRange(controls)
        controls.Last.BringToFront()
        Return buttons
    End Function

    ''' <summary>A read-only, whole-row-selecting grid.</summary>
    Friend Function NewListGrid() As DataGridView
        Return New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells}
    End Function

End Module

Friend Module BookLists

    ''' <summary>Every registered book, by name.</summary>
    Friend Function GetBooks() As List(Of CLS_BookInfo)
        Dim bal As New Global.LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Book
        Dim result As New List(Of CLS_BookInfo)
        For Each row As DataRow In SqlHelper.ExecuteDataTable("SELECT Id FROM eBooks ORDER BY Name").Rows
            result.Add(bal.GetBook(CInt(row("Id"))))
        Next
        Return result
    End Function

End Module
