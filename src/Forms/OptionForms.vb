Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess

Namespace Forms

    ''' <summary>Notes of one document (the book's header table and the document number). Aceptar stores the new note.</summary>
    Public Class xEBN180021
        Inherits Form

        ''' <summary>
        ''' tableName and numDoc together pick the document whose notes are read from and written to
        ''' eBookNotes. Both are fixed when the form is built, so each instance serves a single
        ''' document.
        ''' </summary>
        Private ReadOnly tableName As String
        Private ReadOnly numDoc As Integer
        Private ReadOnly txtHistory As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical}
        Private ReadOnly txtNote As New TextBox With {.Dock = DockStyle.Bottom, .Multiline = True, .Height = 80, .ScrollBars = ScrollBars.Vertical}

        Public Sub New(tableName As String, numDoc As Integer)
            Me.tableName = tableName
            Me.numDoc = numDoc
            Dim buttons = Dialogs.SetUpDialog(Me, String.Format("Notas del documento {0}", numDoc), New Size(520, 420), True, txtNote, txtHistory)
            buttons.Item1.Parent.SendToBack() ' the bar docks first, so the new-note box stands above it
            ' SaveNote only inserts the row. The history box shows the new note only the next time
            ' the form becomes visible, when OnVisibleChanged reloads it.
            AddHandler buttons.Item1.Click, AddressOf SaveNote
        End Sub

        ' The form is kept between clicks: each time it is shown it lists the stored notes.
        Protected Overrides Sub OnVisibleChanged(e As EventArgs)
            MyBase.OnVisibleChanged(e)
            ' Hiding the form also raises this event. Returning here keeps a hidden form from
            ' querying the notes.
            If Not Visible Then Return
            Dim lines As New List(Of String)
            ' Notes come in key order (NUM_DOC), not sorted by the Fecha value.
            For Each row As DataRow In SqlHelper.ExecuteDataTable("SELECT Fecha, Usuario, Nota FROM eBookNotes WHERE TableName = @p0 AND DocumentNumber = @p1 ORDER BY NUM_DOC", tableName, numDoc).Rows
                ' Each history line reads "date user: note", with Fecha turned to text by the
                ' default conversion of the current culture.
                lines.Add(String.Format("{0} {1}: {2}", row("Fecha"), row("Usuario"), row("Nota")))
            Next
            txtHistory.Text = String.Join(Environment.NewLine, lines)
            ' The box is cleared on every showing, so a note typed but not saved is lost once the
            ' form is hidden and shown again.
            txtNote.Clear()
            txtNote.Select()
        End Sub

        Private Sub SaveNote(sender As Object, e As EventArgs)
            ' Blank or whitespace-only text stores nothing. A note that is stored is trimmed
            ' first.
            If txtNote.Text.Trim = "" Then Return
            Dim user = Global.LORVAVEX.PROCNASA.GLOBAL.gUsuario
            ' The time is the local clock of this machine. When there is no global user, an empty
            ' login is stored instead of failing.
            SqlHelper.ExecuteNonQuery("INSERT INTO eBookNotes (TableName, DocumentNumber, Fecha, Usuario, Nota) VALUES (@p0, @p1, @p2, @p3, @p4)",
                                      tableName, numDoc, Date.Now, If(user Is Nothing, "", user.Login), txtNote.Text.Trim)
        End Sub
    End Class

    ''' <summary>Lists the header and detail fields with their formulas and calculation order.</summary>
    Public Class xEBC400011
        Inherits Form

        Private ReadOnly grid As DataGridView = Dialogs.NewListGrid()

        Public Property Fields As CLS_Template_Field_Collection

        Public Sub New()
            Dialogs.SetUpDialog(Me, "Fórmulas", New Size(720, 420), False, grid)
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            ' Columns added by name alone are String columns, so Orden sorts as text in the grid:
            ' "10" comes before "2".
            Dim dt As New DataTable
            For Each colName In {"Sección", "Campo", "Descripción", "Orden", "Fórmula"}
                dt.Columns.Add(colName)
            Next
            ' With Fields unset, the grid shows the column headers and no rows.
            If Fields IsNot Nothing Then
                For Each f In Fields
                    dt.Rows.Add(f.Section, f.FieldName, f.Description, f.CalculationOrder, f.Formula)
                Next
            End If
            grid.DataSource = dt
            grid.AutoResizeColumns() ' to the bound values, which Mono's DisplayedCells mode does not follow
        End Sub
    End Class

    ''' <summary>Key help: the keys the capture answers, and a link to its documentation when it is set.</summary>
    Public Class EA100020
        Inherits Form

        ''' <summary>
        ''' The key list is fixed text built here. It is not read from the capture's own key
        ''' handling.
        ''' </summary>
        Friend ReadOnly txtKeys As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .Text = String.Join(Environment.NewLine,
            "Ctrl+N  Nuevo documento", "Ctrl+G  Guardar", "Ctrl+B  Búsqueda avanzada", "Ctrl+I  Importar documento", "Ctrl+A  Ayuda de teclas",
            "Ctrl+S  Salir", "Ctrl+R  Reportes", "Alt+A  Agenda", "Alt+S  Calculadora", "Alt+D  Contactos", "Alt+C  Calendario",
            "Alt+P  Soporte", "Alt+L  Cambiar contraseña", "Alt+Z  Salir", "F4  Ayuda de documentos (en el número de documento)")}
        Friend ReadOnly lnkUrl As New LinkLabel With {.Dock = DockStyle.Bottom, .Height = 24}

        Public Property UrlDocumentation As String

        Public Sub New()
            Dialogs.SetUpDialog(Me, "Ayuda de teclas", New Size(420, 400), False, lnkUrl, txtKeys)
            AddHandler lnkUrl.LinkClicked, Sub()
                                               Try
                                                   ' A failure to open the link, including a bad or
                                                   ' missing address, is shown in a message box instead
                                                   ' of being thrown.
                                                   Process.Start(UrlDocumentation)
                                               Catch ex As Exception
                                                   MessageBox.Show(ex.Message, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                               End Try
                                           End Sub
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            ' The link is set only at load, so UrlDocumentation must be assigned before the form
            ' is shown. A blank value hides the link.
            lnkUrl.Visible = Not String.IsNullOrWhiteSpace(UrlDocumentation)
            lnkUrl.Text = UrlDocumentation
        End Sub
    End Class

    ''' <summary>Asks for the month of a monthly book.</summary>
    Public Class frm_Fecha
        Inherits Form

        ''' <summary>
        ''' The format shows only month and year, but Value still carries a day and a time, which a
        ''' caller wanting the month must ignore.
        ''' </summary>
        Public dtpDate As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "MMMM yyyy", .Location = New Point(12, 12), .Width = 200}

        Public Sub New()
            Text = "Fecha"
            ClientSize = New Size(300, 90)
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            Controls.Add(dtpDate)
            Dialogs.AddOkCancel(Me)
        End Sub
    End Class

End Namespace
