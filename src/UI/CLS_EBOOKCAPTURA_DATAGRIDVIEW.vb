Imports System.Globalization
Imports ClosedXML.Excel
Imports BL = LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports MsgArgs = LORVAVEX.PROCNASA.EventArguments.CLS_MessageEventArgs

''' <summary>A detail grid column that knows its template field.</summary>
Public Class CLS_FieldTextBoxColumn
    Inherits DataGridViewTextBoxColumn

    Public Property Field As BL.CLS_Template_Fields

    Public Overrides Function Clone() As Object
        Dim c As CLS_FieldTextBoxColumn = CType(MyBase.Clone(), CLS_FieldTextBoxColumn)
        c.Field = Field
        Return c
    End Function
End Class

''' <summary>
''' The detail grid of a book document: one column per detail field, bound to the detail table
''' (DataSource is set by the capture control; columns are never generated).
''' </summary>
Public Class CLS_EBOOKCAPTURA_DATAGRIDVIEW
    Inherits DataGridView

    Public Event MyControlMessaging(sender As Object, e As MsgArgs)

    Public Property Fields As BL.CLS_Template_Field_Collection
    Public Property DocumentUI As CLS_Book_Document
    Public Property BookId As Integer

    Public Sub New()
        AutoGenerateColumns = False
        AllowUserToAddRows = True
        AllowUserToDeleteRows = True
        SelectionMode = DataGridViewSelectionMode.RowHeaderSelect
        EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2
        RowHeadersWidth = 24
        BackgroundColor = SystemColors.Window
        MinimumSize = New Size(0, 120)
    End Sub

    ''' <summary>The table a grid shows, directly or through a DataView or a BindingSource.</summary>
    Friend Shared Function TableOf(grid As DataGridView) As DataTable
        If grid Is Nothing Then Return Nothing
        Dim dt = TryCast(grid.DataSource, DataTable)
        If dt Is Nothing AndAlso TypeOf grid.DataSource Is DataView Then dt = CType(grid.DataSource, DataView).Table
        If dt Is Nothing AndAlso TypeOf grid.DataSource Is BindingSource Then dt = TryCast(CType(grid.DataSource, BindingSource).DataSource, DataTable)
        Return dt
    End Function

    ''' <summary>Builds the columns: IDDET and CVE_ENC hidden, then the detail fields in tab order.</summary>
    Public Sub LoadColumns(dt As DataTable)
        AutoGenerateColumns = False
        Columns.Clear()
        If dt Is Nothing Then Exit Sub

        For Each key In {"IDDET", "CVE_ENC"}
            If dt.Columns.Contains(key) Then
                Columns.Add(New DataGridViewTextBoxColumn With {
                    .Name = key, .DataPropertyName = dt.Columns(key).ColumnName, .HeaderText = key,
                    .Visible = False, .ReadOnly = True})
            End If
        Next

        If Fields Is Nothing Then Exit Sub
        For Each f In Fields
            If f Is Nothing OrElse Not dt.Columns.Contains(f.FieldName) Then Continue For
            If f.FieldName.Equals("IDDET", StringComparison.OrdinalIgnoreCase) OrElse f.FieldName.Equals("CVE_ENC", StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim col As New CLS_FieldTextBoxColumn With {
                .Field = f,
                .Name = f.FieldName,
                .DataPropertyName = f.FieldName,
                .HeaderText = f.Description,
                .Visible = Not f.Hide,
                .ReadOnly = f.isReadOnly OrElse Not String.IsNullOrWhiteSpace(f.Formula),
                .SortMode = DataGridViewColumnSortMode.NotSortable
            }
            If f.Width > 0 Then col.Width = f.Width
            If f.Length > 0 AndAlso f.FieldType.Trim.ToUpper = "TEXTO" Then col.MaxInputLength = f.Length
            Select Case f.FieldType.Trim.ToUpper
                Case "NUMERO"
                    col.DefaultCellStyle.Format = "N2"
                    col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                Case "FECHA"
                    col.DefaultCellStyle.Format = "d"
            End Select
            If col.ReadOnly Then col.DefaultCellStyle.BackColor = SystemColors.Control
            Columns.Add(col)
        Next
    End Sub

    ''' <summary>True while a key other than Delete moves the current cell.</summary>
    Private m_KeyMove As Boolean

    ''' <summary>Mono's Delete removes the chosen rows without UserDeletedRow: the totals follow here.</summary>
    Protected Overrides Function ProcessDataGridViewKey(e As KeyEventArgs) As Boolean
        m_KeyMove = e.KeyCode <> Keys.Delete
        Try
            Dim handled As Boolean = MyBase.ProcessDataGridViewKey(e)
            If handled AndAlso e.KeyCode = Keys.Delete Then CLS_Book_Document.Recalculate(DocumentUI)
            Return handled
        Finally
            m_KeyMove = False
        End Try
    End Function

    ''' <summary>
    ''' Mono's grid turns its new-row line into a bound row in ways that lose or double rows. Here the
    ''' user's step onto that line (a key or a click) adds an empty detail row in its place, or goes
    ''' to the empty row above it; any other move there (rows removed under the current cell) leaves no current cell.
    ''' </summary>
    Protected Overrides Function SetCurrentCellAddressCore(columnIndex As Integer, rowIndex As Integer, setAnchorCellAddress As Boolean, validateCurrentCell As Boolean, throughMouseClick As Boolean) As Boolean
        Dim dt = TableOf(Me)
        If rowIndex < 0 OrElse rowIndex <> NewRowIndex OrElse dt Is Nothing Then Return MyBase.SetCurrentCellAddressCore(columnIndex, rowIndex, setAnchorCellAddress, validateCurrentCell, throughMouseClick)
        If Not (m_KeyMove OrElse throughMouseClick) Then
            MyBase.SetCurrentCellAddressCore(-1, -1, setAnchorCellAddress, validateCurrentCell, False)
            Return False
        End If
        If Not EndEdit() Then Return False
        Dim above = If(rowIndex > 0, TryCast(Rows(rowIndex - 1).DataBoundItem, DataRowView), Nothing)
        If above IsNot Nothing AndAlso BL.CLS_Book_Document.IsEmptyDetail(above.Row) Then
            rowIndex -= 1
        Else
            AllowUserToAddRows = False
            dt.Rows.Add(dt.NewRow())
            AllowUserToAddRows = True
        End If
        Return MyBase.SetCurrentCellAddressCore(columnIndex, rowIndex, setAnchorCellAddress, validateCurrentCell, throughMouseClick)
    End Function

    Protected Overrides Sub OnCellEnter(e As DataGridViewCellEventArgs)
        MyBase.OnCellEnter(e)
        If e.ColumnIndex < 0 OrElse e.ColumnIndex >= Columns.Count Then Exit Sub
        Dim fc = TryCast(Columns(e.ColumnIndex), CLS_FieldTextBoxColumn)
        Dim text As String = If(fc IsNot Nothing AndAlso fc.Field IsNot Nothing, fc.Field.Description, Columns(e.ColumnIndex).HeaderText)
        RaiseEvent MyControlMessaging(Me, New MsgArgs(text))
    End Sub

    Protected Overrides Sub OnCellEndEdit(e As DataGridViewCellEventArgs)
        MyBase.OnCellEndEdit(e)
        CLS_Book_Document.Recalculate(DocumentUI)
    End Sub

    ''' <summary>Leaving the grid commits the row being captured (Mono's grid keeps it pending), so a save sees it.</summary>
    Protected Overrides Sub OnLeave(e As EventArgs)
        MyBase.OnLeave(e)
        If DataSource IsNot Nothing AndAlso EndEdit() Then BindingContext(DataSource).EndCurrentEdit()
    End Sub

    Protected Overrides Sub OnDataError(displayErrorDialogIfNoHandler As Boolean, e As DataGridViewDataErrorEventArgs)
        ' A value that does not fit the column is reported in the status bar instead of a dialog.
        e.ThrowException = False
        Dim name As String = If(e.ColumnIndex >= 0 AndAlso e.ColumnIndex < Columns.Count, Columns(e.ColumnIndex).HeaderText, "")
        RaiseEvent MyControlMessaging(Me, New MsgArgs(String.Format("Valor no válido en {0}: {1}", name, e.Exception.Message)))
        MyBase.OnDataError(False, e)
    End Sub

#Region "Detail to and from a file"

    ''' <summary>The detail columns of the file: the field columns, in grid order.</summary>
    Private Function FileColumns(dt As DataTable) As List(Of String)
        Dim result As New List(Of String)
        For Each col As DataGridViewColumn In Columns
            Dim fc = TryCast(col, CLS_FieldTextBoxColumn)
            If fc IsNot Nothing AndAlso dt.Columns.Contains(fc.DataPropertyName) Then result.Add(fc.DataPropertyName)
        Next
        Return result
    End Function

    ''' <summary>Writes the live detail rows to a spreadsheet (.xlsx): a header row of column names, then one row per detail row.</summary>
    Public Sub ExportDetailToTempFile(fileName As String)
        EndEdit()
        Dim dt = TableOf(Me)
        If dt Is Nothing Then Throw New InvalidOperationException("El detalle no tiene datos.")
        Dim names = FileColumns(dt)
        Using wb As New XLWorkbook()
            Dim ws = wb.Worksheets.Add("Detalle")
            For c As Integer = 0 To names.Count - 1
                ws.Cell(1, c + 1).Value = names(c)
            Next
            Dim rowNo As Integer = 1
            For Each r As DataRow In dt.Rows
                If Not CLS_Book_Document.IsLive(r) Then Continue For
                rowNo += 1
                For c As Integer = 0 To names.Count - 1
                    ws.Cell(rowNo, c + 1).Value = XLCellValue.FromObject(r(names(c)))
                Next
            Next
            wb.SaveAs(fileName)
        End Using
    End Sub

    ''' <summary>
    ''' Replaces the detail rows with those of the spreadsheet written by ExportDetailToTempFile (columns
    ''' matched to the detail fields by name, ignoring case). Returns True on success.
    ''' </summary>
    Public Function ImportDetailDataFromTempExcel(fileName As String) As Boolean
        Try
            Dim dt = TableOf(Me)
            If dt Is Nothing OrElse String.IsNullOrEmpty(fileName) OrElse Not IO.File.Exists(fileName) Then Return False
            Dim records = ReadSheet(fileName)
            If records.Count = 0 Then Return False

            Dim allowed = FileColumns(dt)
            Dim map As New List(Of KeyValuePair(Of Integer, DataColumn))
            For i As Integer = 0 To records(0).Count - 1
                Dim name = records(0)(i).Trim
                Dim match = allowed.FirstOrDefault(Function(n) n.Equals(name, StringComparison.OrdinalIgnoreCase))
                If match IsNot Nothing Then map.Add(New KeyValuePair(Of Integer, DataColumn)(i, dt.Columns(match)))
            Next
            If map.Count = 0 Then
                MessageBox.Show("El archivo no tiene columnas del detalle.", "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
            End If

            ' Every value is converted before the detail changes: a bad one leaves it as it was.
            Dim newRows As New List(Of DataRow)
            For k As Integer = 1 To records.Count - 1
                Dim rec = records(k)
                If rec.All(Function(s) s.Trim = "") Then Continue For
                Dim nr = dt.NewRow()
                For Each m In map
                    If m.Key < rec.Count Then nr(m.Value) = ToColumnValue(rec(m.Key), m.Value.DataType)
                Next
                newRows.Add(nr)
            Next

            CancelEdit()
            EndEdit()
            ' The grid's new-row placeholder must not become a row while the rows are replaced.
            Dim allowAdd As Boolean = AllowUserToAddRows
            AllowUserToAddRows = False
            CurrentCell = Nothing
            Try
                ' Existing rows are marked deleted, so saving removes them from the book.
                For Each r As DataRow In dt.Rows.Cast(Of DataRow).ToList()
                    If r.RowState = DataRowState.Detached Then Continue For
                    If r.RowState <> DataRowState.Deleted Then r.Delete()
                Next
                newRows.ForEach(AddressOf dt.Rows.Add)
            Finally
                AllowUserToAddRows = allowAdd
            End Try
            CLS_Book_Document.Recalculate(DocumentUI)
            Return True
        Catch ex As Exception
            MessageBox.Show(String.Format("ImportDetailDataFromTempExcel: {0}", ex.Message), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    Private Shared Function ToColumnValue(s As String, type As Type) As Object
        If s Is Nothing OrElse s.Trim = "" Then Return If(type Is GetType(String), CObj(""), DBNull.Value)
        If type Is GetType(String) Then Return s
        Dim inv = CultureInfo.InvariantCulture
        If type Is GetType(Double) OrElse type Is GetType(Decimal) OrElse type Is GetType(Single) Then
            Dim d As Double
            If Double.TryParse(s, NumberStyles.Any, inv, d) OrElse Double.TryParse(s, NumberStyles.Any, CultureInfo.CurrentCulture, d) Then Return Convert.ChangeType(d, type)
            Throw New FormatException(String.Format("'{0}' no es un número.", s))
        End If
        If type Is GetType(Date) Then
            Dim d As Date
            If Date.TryParse(s, inv, DateTimeStyles.None, d) OrElse Date.TryParse(s, d) Then Return d
            Throw New FormatException(String.Format("'{0}' no es una fecha.", s))
        End If
        If type Is GetType(Boolean) Then Return CTRL_BASE.IsYes(s)
        Return Convert.ChangeType(s, type, inv)
    End Function

    ''' <summary>The first sheet's used cells as text, row by row (numbers and dates in the invariant culture).</summary>
    Private Shared Function ReadSheet(fileName As String) As List(Of List(Of String))
        Dim records As New List(Of List(Of String))
        Using wb As New XLWorkbook(fileName)
            Dim ws = wb.Worksheet(1)
            If ws.LastRowUsed() Is Nothing Then Return records
            Dim lastCol = ws.LastColumnUsed().ColumnNumber()
            For r As Integer = 1 To ws.LastRowUsed().RowNumber()
                Dim rec As New List(Of String)
                For c As Integer = 1 To lastCol
                    rec.Add(ws.Cell(r, c).Value.ToString(CultureInfo.InvariantCulture))
                Next
                records.Add(rec)
            Next
        End Using
        Return records
    End Function

#End Region

End Class
