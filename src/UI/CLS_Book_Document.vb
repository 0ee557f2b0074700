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
    Private ReadOnly m_HeaderPanel As Control
    Private ReadOnly m_Detail As DataGridView
    Private ReadOnly m_Totals As DataGridView
    Private ReadOnly m_lblInfo As Label
    Private ReadOnly m_Registered As New List(Of CTRL_BASE)
    Private m_Calculating As Boolean

    Public Sub New(txtNumDoc As TextBox, headerControls As Object, dgvDetail As DataGridView, dgvSummatories As DataGridView, unused As Object, lblInfo As Label)
        m_txtNumDoc = txtNumDoc
        m_HeaderPanel = TryCast(headerControls, Control)
        If m_HeaderPanel Is Nothing Then m_HeaderPanel = New FakePanel
        m_Detail = dgvDetail
        m_Totals = dgvSummatories
        m_lblInfo = lblInfo
    End Sub

    Public ReadOnly Property HeaderPanel As Control
        Get
            Return m_HeaderPanel
        End Get
    End Property

    ''' <summary>The header table, known from the first field control bound to it.</summary>
    Public Property HeaderTable As DataTable

    Friend Sub RegisterControl(ctrl As CTRL_BASE)
        If ctrl IsNot Nothing AndAlso Not m_Registered.Contains(ctrl) Then m_Registered.Add(ctrl)
    End Sub

    ''' <summary>The header field controls: those in HeaderPanel, then any other built for this document.</summary>
    Friend Function FieldControls() As List(Of CTRL_BASE)
        Dim result As New List(Of CTRL_BASE)
        For Each c As Control In m_HeaderPanel.Controls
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
            If m_Detail Is Nothing Then Return Nothing
            Dim dt = TryCast(m_Detail.DataSource, DataTable)
            If dt Is Nothing AndAlso TypeOf m_Detail.DataSource Is DataView Then dt = CType(m_Detail.DataSource, DataView).Table
            Return dt
        End Get
    End Property

    Private Function HeaderRow() As DataRow
        If HeaderTable Is Nothing Then Return Nothing
        For Each r As DataRow In HeaderTable.Rows
            If r.RowState <> DataRowState.Deleted AndAlso r.RowState <> DataRowState.Detached Then Return r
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
                    If r.RowState = DataRowState.Deleted OrElse r.RowState = DataRowState.Detached OrElse IsBlankRow(r) Then Continue For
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

    ''' <summary>The totals row: for each Double column, the sum of that detail column over the live rows.</summary>
    Public Sub UpdateTotals()
        If m_Totals Is Nothing Then Exit Sub
        Dim tot = TryCast(m_Totals.DataSource, DataTable)
        If tot Is Nothing Then Exit Sub
        If tot.Rows.Count = 0 Then tot.Rows.Add(tot.NewRow())
        Dim det = DetailTable
        For Each c As DataColumn In tot.Columns
            If Not GetType(Double).Equals(c.DataType) Then Continue For
            If det Is Nothing OrElse Not det.Columns.Contains(c.ColumnName) Then
                tot.Rows(0)(c) = DBNull.Value
            Else
                tot.Rows(0)(c) = SumColumn(det, c.ColumnName)
            End If
        Next
    End Sub

    Private Shared Function SumColumn(det As DataTable, columnName As String) As Double
        Dim total As Double = 0
        For Each r As DataRow In det.Rows
            If r.RowState = DataRowState.Deleted OrElse r.RowState = DataRowState.Detached Then Continue For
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
                    If r.RowState = DataRowState.Deleted OrElse r.RowState = DataRowState.Detached OrElse IsBlankRow(r) Then Continue For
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

    ''' <summary>A detail row left blank (Mono's grid commits one when its new-row line is entered): neither calculated nor checked, and not saved.</summary>
    Private Shared Function IsBlankRow(r As DataRow) As Boolean
        Return r.Table.Columns.Cast(Of DataColumn)().All(Function(c) c.ColumnName.ToUpper = "IDDET" OrElse c.ColumnName.ToUpper = "CVE_ENC" OrElse IsEmptyValue(r(c)) OrElse False.Equals(r(c)))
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
        If m_Totals IsNot Nothing Then
            Dim tot = TryCast(m_Totals.DataSource, DataTable)
            If tot IsNot Nothing Then
                If tot.Rows.Count = 0 Then tot.Rows.Add(tot.NewRow())
                For Each col As DataColumn In tot.Columns
                    tot.Rows(0)(col) = DBNull.Value
                Next
            End If
        End If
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
            If n IsNot Nothing AndAlso n.Field.LinkToBook > 0 Then n.ClearLink()
        Next
    End Sub

End Class
