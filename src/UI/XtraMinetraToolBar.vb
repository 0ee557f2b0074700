Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>The six general tools (Alt+A, S, D, C, P, L in the capture); Calculadora and Soporte come from the host's appSettings.</summary>
Public Class XtraMinetraToolBar
    Public bbtnAgenda As DevExpress.XtraBars.BarButtonItem
    Public bbtnCalculadora As DevExpress.XtraBars.BarButtonItem
    Public bbtnContactos As DevExpress.XtraBars.BarButtonItem
    Public bbtnCalendario As DevExpress.XtraBars.BarButtonItem
    Public bbtnSoporte As DevExpress.XtraBars.BarButtonItem
    Public bbtnPassword As DevExpress.XtraBars.BarButtonItem

    Public Sub New()
        ' Each lambda passes a table name followed by the columns to show and store.
        bbtnAgenda = NewTool("bbtnAgenda", "Agenda", Sub() ShowUserRows("Agenda", "Fecha", "Asunto"))
        bbtnCalculadora = NewTool("bbtnCalculadora", "Calculadora", AddressOf ShowCalculator)
        bbtnContactos = NewTool("bbtnContactos", "Contactos", Sub() ShowUserRows("Contactos", "Nombre", "Telefono", "Correo"))
        bbtnCalendario = NewTool("bbtnCalendario", "Calendario", AddressOf ShowCalendar)
        ' An absent Soporte setting shows the text with an empty value.
        bbtnSoporte = NewTool("bbtnSoporte", "Soporte", Sub() MessageBox.Show("Soporte técnico: " & Setting("Soporte"), "Soporte", MessageBoxButtons.OK, MessageBoxIcon.Information))
        bbtnPassword = NewTool("bbtnPassword", "Cambiar contraseña", AddressOf ShowPassword)
    End Sub

    Private Shared Function NewTool(name As String, caption As String, action As Action) As DevExpress.XtraBars.BarButtonItem
        Dim item As New DevExpress.XtraBars.BarButtonItem With {.Name = name, .Caption = caption}
        ' Each click runs the given action and ignores the sender and event data.
        AddHandler item.ItemClick, Sub(sender, e) action()
        Return item
    End Function

    ''' <summary>A value of the host's configuration (appSettings), or "".</summary>
    Private Shared Function Setting(key As String) As String
        ' AppSettings returns Nothing for a missing key, which becomes "".
        Return If(Configuration.ConfigurationManager.AppSettings(key), "")
    End Function

    ''' <summary>Starts the calculator program that the host's configuration names (key Calculadora).</summary>
    Private Shared Sub ShowCalculator()
        Try
            ' A missing setting makes Process.Start fail on an empty name. That failure, and any
            ' other, shows the same message.
            Process.Start(Setting("Calculadora"))
        Catch ex As Exception
            MessageBox.Show("No se encontró la calculadora.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Shared Sub ShowCalendar()
        ' AutoSize with GrowAndShrink makes the form fit the single MonthCalendar.
        Using frm As New Form With {.Text = "Calendario", .FormBorderStyle = FormBorderStyle.FixedDialog, .AutoSize = True,
                                    .AutoSizeMode = AutoSizeMode.GrowAndShrink, .StartPosition = FormStartPosition.CenterScreen}
            frm.Controls.Add(New MonthCalendar)
            frm.ShowDialog()
        End Using
    End Sub

    ''' <summary>A grid of the signed-in user's rows of table (keyed by NUM_DOC, owned by Usuario); Aceptar stores the added, changed and deleted rows.</summary>
    Private Shared Sub ShowUserRows(table As String, ParamArray columns As String())
        Dim login = Global.LORVAVEX.PROCNASA.GLOBAL.gUsuario.Login
        ' The login goes in as parameter @p0. The table and column names are formatted into the
        ' SQL text.
        Dim dt = SqlHelper.ExecuteDataTable(String.Format("SELECT NUM_DOC, {0} FROM {1} WHERE Usuario = @p0 ORDER BY NUM_DOC", String.Join(", ", columns), table), login)
        Using frm As New Form With {.Text = table, .Size = New Size(640, 400), .StartPosition = FormStartPosition.CenterScreen}
            Dim rows As New BindingSource(dt, "")
            Dim grid As New CLS_EBOOKCAPTURA_DATAGRIDVIEW With {.AutoGenerateColumns = True, .Dock = DockStyle.Fill, .DataSource = rows, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
            frm.Controls.Add(grid)
            Dialogs.AddOkCancel(frm)
            AddHandler frm.Load, Sub() grid.Columns("NUM_DOC").Visible = False
            ' Cancelling discards every edit, and nothing is written.
            If frm.ShowDialog() <> DialogResult.OK Then Return
            ' Commits the pending cell edit and then the current row, so RowState below reflects
            ' the last change.
            grid.EndEdit()
            rows.EndEdit()
            ' Returns a row's values in the order of the columns, which matches the @p numbering
            ' below.
            Dim values = Function(r As DataRow) columns.Select(Function(c) r(c))
            For Each r As DataRow In dt.Rows
                ' A row left blank (Mono's grid adds one when the new row is clicked) is not stored.
                If r.RowState = DataRowState.Added AndAlso values(r).All(Function(v) v.ToString = "") Then Continue For
                Select Case r.RowState
                    Case DataRowState.Added
                        ' For Agenda this builds "INSERT INTO Agenda (Fecha, Asunto, Usuario)
                        ' VALUES (@p0, @p1, @p2)", with the login appended as the last value.
                        SqlHelper.ExecuteNonQuery(String.Format("INSERT INTO {0} ({1}, Usuario) VALUES ({2}, @p{3})", table, String.Join(", ", columns),
                                                  String.Join(", ", columns.Select(Function(c, i) "@p" & i)), columns.Length), values(r).Concat({login}).ToArray())
                    Case DataRowState.Modified
                        ' For Contactos this builds "UPDATE Contactos SET Nombre = @p0, Telefono =
                        ' @p1, Correo = @p2 WHERE NUM_DOC = @p3", with the key as the last value.
                        ' Unchanged rows match no case and send nothing.
                        SqlHelper.ExecuteNonQuery(String.Format("UPDATE {0} SET {1} WHERE NUM_DOC = @p{2}", table,
                                                  String.Join(", ", columns.Select(Function(c, i) c & " = @p" & i)), columns.Length), values(r).Concat({r("NUM_DOC")}).ToArray())
                    Case DataRowState.Deleted
                        ' A deleted row's current values cannot be read, so the key comes from its
                        ' Original version.
                        SqlHelper.ExecuteNonQuery(String.Format("DELETE FROM {0} WHERE NUM_DOC = @p0", table), r("NUM_DOC", DataRowVersion.Original))
                End Select
            Next
        End Using
    End Sub

    ''' <summary>Changes the signed-in user's password in the users table: the current one, then the new one twice.</summary>
    Private Shared Sub ShowPassword()
        Using frm As New Form With {.Text = "Cambiar contraseña", .ClientSize = New Size(320, 140), .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterScreen}
            Dim boxes As New List(Of TextBox)
            For Each caption In {"Contraseña actual", "Contraseña nueva", "Confirmar"}
                ' Rows are 30 px apart, and each label sits 4 px below its box's top. For example,
                ' the third label is at y 72 and its box at y 68.
                frm.Controls.Add(New Label With {.Text = caption, .Location = New Point(8, 12 + boxes.Count * 30), .AutoSize = True})
                boxes.Add(New TextBox With {.UseSystemPasswordChar = True, .Location = New Point(140, 8 + boxes.Count * 30), .Width = 170})
                frm.Controls.Add(boxes.Last)
            Next
            ' Aceptar closes the dialog only on success, as the F4 picker: after an error it stays open for another try.
            Dim btnOk = Dialogs.AddOkCancel(frm).Item1
            ' With DialogResult None, clicking no longer closes the form. The handler closes it by
            ' setting frm.DialogResult.
            btnOk.DialogResult = DialogResult.None
            AddHandler btnOk.Click,
                Sub()
                    ' An empty new password gets the same message as a mismatch.
                    If boxes(1).Text = "" OrElse boxes(1).Text <> boxes(2).Text Then
                        MessageBox.Show("La contraseña nueva y su confirmación no coinciden.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    ElseIf SqlHelper.ExecuteNonQuery("UPDATE Users SET Password = @p0 WHERE ID = @p1 AND Password = @p2", boxes(1).Text,
                                                     Global.LORVAVEX.PROCNASA.GLOBAL.gUsuario.ID, boxes(0).Text) = 0 Then
                        ' No affected rows means no user row matched both the ID and the current
                        ' password.
                        MessageBox.Show("La contraseña actual no es correcta.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Else
                        MessageBox.Show("La contraseña se cambió.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        ' Setting DialogResult on a modal form closes it.
                        frm.DialogResult = DialogResult.OK
                    End If
                End Sub
            ' The result is ignored because the change is already stored when the dialog closes
            ' with OK.
            frm.ShowDialog()
        End Using
    End Sub
End Class
