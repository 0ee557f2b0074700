''' <summary>
''' F4 help on a text box: lists Field1..Field6 of TableName (rows that match the caller's SQL
''' filter) in a picker and writes the chosen row's Field1 into the text box.
''' </summary>
Public Class CLS_PERFORMHELP

    ''' <summary>
    ''' The text box that receives the chosen row's Field1; if it is Nothing, the picker still opens
    ''' but nothing is written.
    ''' </summary>
    Private ReadOnly m_TextBox As TextBox
    Private ReadOnly m_Info As Global.LORVAVEX.PROCNASA.Classes.CLS_TabEstInfo
    Private ReadOnly m_Filter As String

    ''' <summary>
    ''' A Nothing filter is stored as an empty string, so PerformHelp can trim it without a null
    ''' check.
    ''' </summary>
    Public Sub New(txt As TextBox, info As Global.LORVAVEX.PROCNASA.Classes.CLS_TabEstInfo, multiple As Boolean, filter As String, option_ As Integer)
        m_TextBox = txt
        m_Info = info
        m_Filter = If(filter, "")
    End Sub

    Public Sub PerformHelp()
        ' Without a table name or a Field1 there is nothing to query or to write back, so the help
        ' opens nothing.
        If m_Info Is Nothing OrElse String.IsNullOrWhiteSpace(m_Info.TableName) OrElse String.IsNullOrWhiteSpace(m_Info.Field1) Then Exit Sub
        Dim fields = {m_Info.Field1, m_Info.Field2, m_Info.Field3, m_Info.Field4, m_Info.Field5, m_Info.Field6}
        Dim headers = {m_Info.Header1, m_Info.Header2, m_Info.Header3, m_Info.Header4, m_Info.Header5, m_Info.Header6}
        ' Blank field names are dropped from the SELECT list; for example, Field1 "CODE", Field2
        ' "NAME" and the rest empty give "SELECT CODE, NAME FROM table", while the picker still
        ' receives all six names and captions.
        Dim used = fields.Where(Function(f) Not String.IsNullOrWhiteSpace(f)).ToList()
        Dim sql As String = String.Format("SELECT {0} FROM {1}", String.Join(", ", used), m_Info.TableName)
        ' The filter text is appended as it stands after WHERE; a blank filter lists every row of
        ' the table.
        If m_Filter.Trim <> "" Then sql &= " WHERE " & m_Filter
        Dim dt As DataTable = Global.LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDataTable(sql)

        Dim row As DataRow = Nothing
        Using frm As New Global.LORVAVEX.PROCNASA.FRM_AyudaF4(dt, "", m_Info.Description, fields, headers)
            ' Cancelling or closing the picker leaves row as Nothing, so the text box keeps its
            ' current text.
            If frm.ShowDialog() = DialogResult.OK Then row = frm.SelectedRow
        End Using
        If row IsNot Nothing AndAlso m_TextBox IsNot Nothing Then
            Dim v = row(m_Info.Field1)
            If IsDBNull(v) Then
                m_TextBox.Text = ""
            ElseIf (TypeOf v Is Double OrElse TypeOf v Is Decimal OrElse TypeOf v Is Single) AndAlso CDbl(v) = Math.Floor(CDbl(v)) Then
                m_TextBox.Text = CLng(v).ToString
            Else
                m_TextBox.Text = v.ToString
            End If
        End If
    End Sub

End Class

Namespace Global.LORVAVEX.PROCNASA.Classes

    ''' <summary>What a help lists: a table and up to six of its fields with their captions.</summary>
    Public Class CLS_TabEstInfo
        Public Property Description As String = ""
        Public Property TableName As String = ""
        Public Property Field1 As String = ""
        Public Property Field2 As String = ""
        Public Property Field3 As String = ""
        Public Property Field4 As String = ""
        Public Property Field5 As String = ""
        Public Property Field6 As String = ""
        Public Property Header1 As String = ""
        Public Property Header2 As String = ""
        Public Property Header3 As String = ""
        Public Property Header4 As String = ""
        Public Property Header5 As String = ""
        Public Property Header6 As String = ""
    End Class

End Namespace
