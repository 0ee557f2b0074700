' Part D: the other ribbon options: notes, formulas viewer, key help, the monthly book's date, and the toolbar's tools.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess

Namespace Forms

    ''' <summary>Notes of one document (the book's header table and the document number). Aceptar stores the new note.</summary>
    Public Class xEBN180021
        Inherits Form

        Private ReadOnly tableName As String
        Private ReadOnly numDoc As Integer
        Private ReadOnly txtHistory As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical}
        Private ReadOnly txtNote As New TextBox With {.Dock = DockStyle.Bottom, .Multiline = True, .Height = 80, .ScrollBars = ScrollBars.Vertical}

        Public Sub New(tableName As String, numDoc As Integer)
            Me.tableName = tableName
            Me.numDoc = numDoc
            Text = String.Format("Notas del documento {0}", numDoc)
            Size = New Size(520, 420)
            StartPosition = FormStartPosition.CenterParent
            Dim buttons = PartsForms.AddOkCancel(Me)
            Controls.Add(txtNote)
            Controls.Add(txtHistory)
            txtHistory.BringToFront()
            AddHandler buttons.Item1.Click, AddressOf SaveNote
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            Dim lines As New List(Of String)
            For Each row As DataRow In SqlHelper.ExecuteDataTable("SELECT Fecha, Usuario, Nota FROM eBookNotes WHERE TableName = @p0 AND DocumentNumber = @p1 ORDER BY NUM_DOC", tableName, numDoc).Rows
                lines.Add(String.Format("{0} {1}: {2}", row("Fecha"), row("Usuario"), row("Nota")))
            Next
            txtHistory.Text = String.Join(Environment.NewLine, lines)
            txtNote.Clear()
            txtNote.Select()
        End Sub

        Private Sub SaveNote(sender As Object, e As EventArgs)
            If txtNote.Text.Trim = "" Then Return
            Dim user = Global.LORVAVEX.PROCNASA.GLOBAL.gUsuario
            SqlHelper.ExecuteNonQuery("INSERT INTO eBookNotes (TableName, DocumentNumber, Fecha, Usuario, Nota) VALUES (@p0, @p1, @p2, @p3, @p4)",
                                      tableName, numDoc, Date.Now, If(user Is Nothing, "", user.Login), txtNote.Text.Trim)
        End Sub
    End Class

    ''' <summary>Shows the formulas of the template's fields in calculation order.</summary>
    Public Class xEBC400011
        Inherits Form

        Private ReadOnly grid As DataGridView = PartsForms.NewListGrid()

        Public Property Fields As CLS_Template_Field_Collection

        Public Sub New()
            Text = "Fórmulas"
            Size = New Size(720, 420)
            StartPosition = FormStartPosition.CenterParent
            PartsForms.AddOkCancel(Me, False)
            Controls.Add(grid)
            grid.BringToFront()
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            Dim dt As New DataTable
            For Each colName In {"Sección", "Campo", "Descripción", "Orden", "Fórmula"}
                dt.Columns.Add(colName)
            Next
            If Fields IsNot Nothing Then
                For Each f In Fields.Where(Function(x) Not String.IsNullOrWhiteSpace(x.Formula)).OrderBy(Function(x) x.CalculationOrder)
                    dt.Rows.Add(f.Section, f.FieldName, f.Description, f.CalculationOrder, f.Formula)
                Next
            End If
            grid.DataSource = dt
        End Sub
    End Class

    ''' <summary>Key help: where the documentation of this capture is.</summary>
    Public Class EA100020
        Inherits Form

        Private ReadOnly lnkUrl As New LinkLabel With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}

        Public Property UrlDocumentation As String

        Public Sub New()
            Text = "Ayuda"
            Size = New Size(480, 160)
            StartPosition = FormStartPosition.CenterParent
            PartsForms.AddOkCancel(Me, False)
            Controls.Add(lnkUrl)
            lnkUrl.BringToFront()
            AddHandler lnkUrl.LinkClicked, Sub()
                                               Try
                                                   Process.Start(UrlDocumentation)
                                               Catch ex As Exception
                                                   MessageBox.Show(ex.Message, "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                               End Try
                                           End Sub
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            If String.IsNullOrWhiteSpace(UrlDocumentation) Then
                lnkUrl.Text = "No hay documentación configurada para esta opción."
                lnkUrl.LinkArea = New LinkArea(0, 0)
            Else
                lnkUrl.Text = UrlDocumentation
            End If
        End Sub
    End Class

    ''' <summary>Asks for the month of a monthly book.</summary>
    Public Class frm_Fecha
        Inherits Form

        Public dtpDate As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "MMMM yyyy", .Location = New Point(12, 12), .Width = 200}

        Public Sub New()
            Text = "Fecha"
            ClientSize = New Size(300, 90)
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            Controls.Add(dtpDate)
            PartsForms.AddOkCancel(Me)
        End Sub
    End Class

End Namespace

''' <summary>The six general tools (Alt+A, S, D, C, P, L in the capture).</summary>
Public Class XtraMinetraToolBar
    Public bbtnAgenda As DevExpress.XtraBars.BarButtonItem
    Public bbtnCalculadora As DevExpress.XtraBars.BarButtonItem
    Public bbtnContactos As DevExpress.XtraBars.BarButtonItem
    Public bbtnCalendario As DevExpress.XtraBars.BarButtonItem
    Public bbtnSoporte As DevExpress.XtraBars.BarButtonItem
    Public bbtnPassword As DevExpress.XtraBars.BarButtonItem

    Public Sub New()
        bbtnAgenda = NewTool("bbtnAgenda", "Agenda", Nothing)
        bbtnCalculadora = NewTool("bbtnCalculadora", "Calculadora", AddressOf ShowCalculator)
        bbtnContactos = NewTool("bbtnContactos", "Contactos", Nothing)
        bbtnCalendario = NewTool("bbtnCalendario", "Calendario", AddressOf ShowCalendar)
        bbtnSoporte = NewTool("bbtnSoporte", "Soporte", Nothing)
        bbtnPassword = NewTool("bbtnPassword", "Cambiar contraseña", Nothing)
    End Sub

    ''' <summary>A tool that runs action, or tells that it is not available when action is Nothing.</summary>
    Private Shared Function NewTool(name As String, caption As String, action As Action) As DevExpress.XtraBars.BarButtonItem
        Dim item As New DevExpress.XtraBars.BarButtonItem With {.Name = name, .Caption = caption}
        AddHandler item.ItemClick, Sub(sender, e)
                                       If action IsNot Nothing Then
                                           action()
                                       Else
                                           MessageBox.Show(String.Format("La opción {0} no está disponible.", caption), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                       End If
                                   End Sub
        Return item
    End Function

    Private Shared Sub ShowCalculator()
        Try
            Process.Start(If(Environment.OSVersion.Platform = PlatformID.Unix, "gnome-calculator", "calc.exe"))
        Catch ex As Exception
            MessageBox.Show("No se encontró la calculadora.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Shared Sub ShowCalendar()
        Using frm As New Form With {.Text = "Calendario", .FormBorderStyle = FormBorderStyle.FixedDialog, .AutoSize = True,
                                    .AutoSizeMode = AutoSizeMode.GrowAndShrink, .StartPosition = FormStartPosition.CenterScreen}
            frm.Controls.Add(New MonthCalendar)
            frm.ShowDialog()
        End Using
    End Sub
End Class
