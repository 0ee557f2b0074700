Imports System.Globalization
Imports System.Text.RegularExpressions
Imports BL = LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer

''' <summary>
''' The screen side of a book document: the number box, the header field controls (listed in the
''' off-screen HeaderPanel), the detail grid, the totals grid and the information label.
''' </summary>
Public Class CLS_Book_Document

    ''' <summary>
    ''' Off-screen container that only lists the CTRL_BASE controls of the header. Their editors
    ''' live in the visible layout (CTRL_FIELDBASE re-parents them).
    ''' </summary>
    Public Class FakePanel
        Inherits Panel
    End Class

    Private ReadOnly m_txtNumDoc As TextBox
    Private ReadOnly m_Detail As DataGridView
    Private ReadOnly m_Totals As DataGridView
    Private ReadOnly m_lblInfo As Label
    Private ReadOnly m_Registered As New List(Of CTRL_BASE)
    Private m_Calculating As Boolean

    Public Sub New(txtNumDoc As TextBox, headerControls As Object, dgvDetail As DataGridView, dgvSummatories As DataGridView, unused As Object, lblInfo As Label)
        m_txtNumDoc = txtNumDoc
        HeaderPanel = If(TryCast(headerControls, Control), New FakePanel)
        m_Detail = dgvDetail
        m_Totals = dgvSummatories
        m_lblInfo = lblInfo
    End Sub

    Public ReadOnly Property HeaderPanel As Control

    ''' <summary>The header table, known from the first field control bound to it.</summary>
    Public Property HeaderTable As DataTable

    Friend Sub RegisterControl(ctrl As CTRL_BASE)
        If ctrl IsNot Nothing AndAlso Not m_Registered.Contains(ctrl) Then m_Registered.Add(ctrl)
    End Sub

    ''' <summary>The header field controls: those in HeaderPanel, then any other built for this document.</summary>
    Friend Function FieldControls() As List(Of CTRL_BASE)
        Dim result As New List(Of CTRL_BASE)
        For Each c As Control In HeaderPanel.Controls
            Dim b = TryCast(c, CTRL_BASE)
            If b IsNot Nothing AndAlso b.Field IsNot Nothing Then result.Add(b)
        Next
        For Each b In m_Registered
            If Not b.IsDisposed AndAlso b.Field IsNot Nothing AndAlso Not result.Contains(b) Then result.Add(b)
        Next
        Return result
    End Function

    Private ReadOnly Property DetailTable As DataTable
        Get
            Return CLS_EBOOKCAPTURA_DATAGRIDVIEW.TableOf(m_Detail)
        End Get
    End Property

    Private Function HeaderRow() As DataRow
        If HeaderTable Is Nothing Then Return Nothing
        For Each r As DataRow In HeaderTable.Rows
            If IsLive(r) Then Return r
        Next
        Return Nothing
    End Function

    Private Function DetailFields() As List(Of BL.CLS_Template_Fields)
        Dim result As New List(Of BL.CLS_Template_Fields)
        Dim grid = TryCast(m_Detail, CLS_EBOOKCAPTURA_DATAGRIDVIEW)
        If grid IsNot Nothing AndAlso grid.Fields IsNot Nothing Then
            For Each f In grid.Fields
                If f IsNot Nothing Then result.Add(f)
            Next
        ElseIf m_Detail IsNot Nothing Then
            For Each col As DataGridViewColumn In m_Detail.Columns
                Dim fc = TryCast(col, CLS_FieldTextBoxColumn)
                If fc IsNot Nothing AndAlso fc.Field IsNot Nothing Then result.Add(fc.Field)
            Next
        End If
        Return result
    End Function

#Region "Calculations"

    ''' <summary>
    ''' Evaluates every field's formula in calculation order: the detail rows first, then the
    ''' totals row, then the header (whose formulas may name detail fields: their sum is used).
    ''' </summary>
    Public Sub CalculateFields()
        If m_Calculating Then Exit Sub
        m_Calculating = True
        Try
            Dim hdr = HeaderRow()
            Dim det = DetailTable

            Dim detFormulas = DetailFields().Where(Function(f) Not String.IsNullOrWhiteSpace(f.Formula)).OrderBy(Function(f) f.CalculationOrder).ToList()
            If det IsNot Nothing AndAlso detFormulas.Count > 0 Then
                For Each r As DataRow In det.Rows
                    If Not IsLive(r) OrElse BL.CLS_Book_Document.IsEmptyDetail(r) Then Continue For
                    For Each f In detFormulas
                        If det.Columns.Contains(f.FieldName) Then SetCalculated(r, f, hdr, det)
                    Next
                Next
            End If

            UpdateTotals()

            If hdr IsNot Nothing Then
                Dim hdrFormulas = FieldControls().Where(Function(c) Not String.IsNullOrWhiteSpace(c.Field.Formula)).OrderBy(Function(c) c.Field.CalculationOrder).ToList()
                For Each c In hdrFormulas
                    If hdr.Table.Columns.Contains(c.Field.FieldName) Then SetCalculated(hdr, c.Field, Nothing, det)
                Next
                ' The row may be in an edit that raises no change notice: the editors are refreshed.
                For Each c In hdrFormulas
                    c.RefreshValue()
                Next
            End If
        Finally
            m_Calculating = False
        End Try
    End Sub

    ''' <summary>CalculateFields after an editor or the grid was left; a failure is only traced.</summary>
    Friend Shared Sub Recalculate(doc As CLS_Book_Document)
        Try
            If doc IsNot Nothing Then doc.CalculateFields()
        Catch ex As Exception
            Trace.WriteLine("CalculateFields: " & ex.Message)
        End Try
    End Sub

    ''' <summary>The totals row: for each totalizable detail field, the sum of its column over the live rows.</summary>
    Public Sub UpdateTotals()
        Dim tot = TotalsRow()
        If tot Is Nothing Then Exit Sub
        Dim det = DetailTable
        Dim totalized = DetailFields().Where(Function(f) f.isTotalizable).Select(Function(f) f.FieldName).ToList()
        For Each c As DataColumn In tot.Table.Columns
            If Not GetType(Double).Equals(c.DataType) Then Continue For
            If det Is Nothing OrElse Not det.Columns.Contains(c.ColumnName) OrElse Not totalized.Contains(c.ColumnName, StringComparer.OrdinalIgnoreCase) Then
                tot(c) = DBNull.Value
            Else
                tot(c) = SumColumn(det, c.ColumnName)
            End If
        Next
    End Sub

    ''' <summary>The totals grid's only row (added when missing), or Nothing without a totals table.</summary>
    Private Function TotalsRow() As DataRow
        Dim tot = If(m_Totals Is Nothing, Nothing, TryCast(m_Totals.DataSource, DataTable))
        If tot Is Nothing Then Return Nothing
        If tot.Rows.Count = 0 Then tot.Rows.Add(tot.NewRow())
        Return tot.Rows(0)
    End Function

    Private Shared Function SumColumn(det As DataTable, columnName As String) As Double
        Dim total As Double = 0
        For Each r As DataRow In det.Rows
            If Not IsLive(r) Then Continue For
            Dim v = r(columnName)
            If Not IsDBNull(v) AndAlso IsNumeric(v) Then total += CDbl(v)
        Next
        Return total
    End Function

    Private Sub SetCalculated(row As DataRow, f As BL.CLS_Template_Fields, hdr As DataRow, det As DataTable)
        Try
            Dim expr = Regex.Replace(f.Formula.Trim.TrimStart("="c), "\[([^\]]+)\]", Function(m) Literal(m.Groups(1).Value.Trim, row, hdr, det))
            Dim result As Object
            Using t As New DataTable()
                t.Locale = CultureInfo.InvariantCulture
                t.Columns.Add("v", GetType(Object), expr)
                t.Rows.Add(t.NewRow())
                result = t.Rows(0)(0)
            End Using
            Dim col = row.Table.Columns(f.FieldName)
            Dim value As Object = DBNull.Value
            If result IsNot Nothing AndAlso Not IsDBNull(result) Then
                If TypeOf result Is Double AndAlso (Double.IsNaN(CDbl(result)) OrElse Double.IsInfinity(CDbl(result))) Then
                    value = DBNull.Value
                ElseIf col.DataType Is GetType(String) Then
                    value = Convert.ToString(result, CultureInfo.InvariantCulture)
                Else
                    value = Convert.ChangeType(result, col.DataType, CultureInfo.InvariantCulture)
                End If
            End If
            If Not Object.Equals(row(col), value) Then row(col) = value
        Catch ex As Exception
            Trace.WriteLine(String.Format("CalculateFields [{0}] {1}: {2}", f.FieldName, f.Formula, ex.Message))
        End Try
    End Sub

    ''' <summary>The literal that replaces [NAME]: the row's own column, else the header's, else the detail sum.</summary>
    Private Shared Function Literal(name As String, row As DataRow, hdr As DataRow, det As DataTable) As String
        If row.Table.Columns.Contains(name) Then Return ToLiteral(row(name), row.Table.Columns(name).DataType)
        If hdr IsNot Nothing AndAlso hdr.Table.Columns.Contains(name) Then Return ToLiteral(hdr(name), hdr.Table.Columns(name).DataType)
        If det IsNot Nothing AndAlso det.Columns.Contains(name) Then Return ToLiteral(SumColumn(det, name), GetType(Double))
        Return "[" & name & "]"
    End Function

    Private Shared Function ToLiteral(v As Object, type As Type) As String
        Dim inv = CultureInfo.InvariantCulture
        If v Is Nothing OrElse IsDBNull(v) Then
            If type Is GetType(String) Then Return "''"
            If type Is GetType(Boolean) Then Return "False"
            Return "0"
        End If
        If TypeOf v Is String Then Return "'" & CStr(v).Replace("'", "''") & "'"
        If TypeOf v Is Boolean Then Return If(CBool(v), "True", "False")
        If TypeOf v Is Date Then Return "#" & CDate(v).ToString("MM/dd/yyyy HH:mm:ss", inv) & "#"
        If IsNumeric(v) Then Return "(" & Convert.ToDouble(v, inv).ToString("R", inv) & ")"
        Return "'" & v.ToString.Replace("'", "''") & "'"
    End Function

#End Region

    ''' <summary>Mandatory header fields (and mandatory detail columns) must have a value.</summary>
    Public Function DataIsValid() As Boolean
        Dim missing As New List(Of String)
        Dim firstEditor As Control = Nothing
        Dim hdr = HeaderRow()
        For Each c In FieldControls()
            If Not c.Field.isMandatory Then Continue For
            Dim v As Object
            If hdr IsNot Nothing AndAlso hdr.Table.Columns.Contains(c.Field.FieldName) Then
                v = hdr(c.Field.FieldName)
            ElseIf c.Editor IsNot Nothing Then
                v = c.Editor.EditValue
            Else
                v = Nothing
            End If
            If IsEmptyValue(v) Then
                missing.Add(c.Field.Description)
                If firstEditor Is Nothing Then firstEditor = c.Editor
            End If
        Next
        Dim det = DetailTable
        If det IsNot Nothing Then
            For Each f In DetailFields()
                If Not f.isMandatory OrElse Not det.Columns.Contains(f.FieldName) Then Continue For
                Dim n As Integer = 0
                For Each r As DataRow In det.Rows
                    If Not IsLive(r) OrElse BL.CLS_Book_Document.IsEmptyDetail(r) Then Continue For
                    n += 1
                    If IsEmptyValue(r(f.FieldName)) Then
                        missing.Add(String.Format("{0} (renglón {1})", f.Description, n))
                        Exit For
                    End If
                Next
            Next
        End If
        If missing.Count = 0 Then Return True
        MessageBox.Show("Los siguientes campos son obligatorios: " & String.Join(", ", missing), "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        If firstEditor IsNot Nothing AndAlso firstEditor.CanFocus Then firstEditor.Focus()
        Return False
    End Function

    Friend Shared Function IsLive(r As DataRow) As Boolean
        Return r.RowState <> DataRowState.Deleted AndAlso r.RowState <> DataRowState.Detached
    End Function

    Private Shared Function IsEmptyValue(v As Object) As Boolean
        Return v Is Nothing OrElse IsDBNull(v) OrElse (TypeOf v Is String AndAlso CStr(v).Trim = "")
    End Function

    ''' <summary>Clears the editors, the information label and the totals.</summary>
    Public Sub ClearControls()
        For Each c In FieldControls()
            c.ClearValue()
        Next
        If m_lblInfo IsNot Nothing Then m_lblInfo.Text = ""
        Dim tot = TotalsRow()
        If tot IsNot Nothing Then tot.ItemArray = tot.ItemArray.Select(Function(v) CObj(DBNull.Value)).ToArray()
    End Sub

    ''' <summary>Shows the header's NUM_DOC in the number box and who captured it in the label.</summary>
    Public Sub SetDocumentNumber(dtEnc As DataTable)
        If dtEnc Is Nothing OrElse dtEnc.Rows.Count = 0 Then Exit Sub
        Dim r = dtEnc.Rows(0)
        If dtEnc.Columns.Contains("NUM_DOC") AndAlso Not IsDBNull(r("NUM_DOC")) AndAlso m_txtNumDoc IsNot Nothing Then
            m_txtNumDoc.Text = CStr(CLng(r("NUM_DOC")))
        End If
        If m_lblInfo IsNot Nothing Then
            If dtEnc.Columns.Contains("usuario") AndAlso Not IsDBNull(r("usuario")) AndAlso CStr(r("usuario")).Trim <> "" Then
                m_lblInfo.Text = "Capturado por " & CStr(r("usuario")).Trim
            Else
                m_lblInfo.Text = ""
            End If
        End If
        If HeaderTable Is Nothing Then HeaderTable = dtEnc
        UpdateTotals()
    End Sub

    Public Sub ChangeHeaderFieldsReadOnlyProperty(value As Boolean)
        For Each c In FieldControls()
            c.SetReadOnly(value OrElse c.Field.isReadOnly)
        Next
    End Sub

    Public Sub ChangeDetailGridReadOnlyProperty(value As Boolean)
        If m_Detail Is Nothing Then Exit Sub
        m_Detail.ReadOnly = value
        m_Detail.AllowUserToAddRows = Not value
        m_Detail.AllowUserToDeleteRows = Not value
        If Not value Then
            ' Calculated and read-only fields stay read-only when the grid is opened again.
            For Each col As DataGridViewColumn In m_Detail.Columns
                Dim fc = TryCast(col, CLS_FieldTextBoxColumn)
                If fc IsNot Nothing AndAlso fc.Field IsNot Nothing Then
                    fc.ReadOnly = fc.Field.isReadOnly OrElse Not String.IsNullOrWhiteSpace(fc.Field.Formula)
                End If
            Next
        End If
    End Sub

    ''' <summary>Each linked number field forgets the document of the other book it pointed to.</summary>
    Public Sub ClearLinkReferences()
        For Each c In FieldControls()
            Dim n = TryCast(c, CTRL_NUMERO)
            If n Is Nothing OrElse n.Field.LinkToBook <= 0 Then Continue For
            n.ClearLink()
            ' An editor on a page not shown yet is not bound yet: the row is cleared too.
            Dim hdr = HeaderRow()
            If hdr IsNot Nothing AndAlso hdr.Table.Columns.Contains(n.Field.FieldName) Then hdr(n.Field.FieldName) = DBNull.Value
        Next
        ' Called after an import filled the tables: Mono's grid leaves out the last row added while it shows the new-row line,
        ' and the totals and the label are those of the imported rows and of a new document.
        If m_Detail IsNot Nothing AndAlso m_Detail.AllowUserToAddRows Then m_Detail.AllowUserToAddRows = False : m_Detail.AllowUserToAddRows = True
        UpdateTotals()
        If m_lblInfo IsNot Nothing Then m_lblInfo.Text = ""
    End Sub

End Class
