Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>Stored filters (table eBookFilters: Id, FilterText with placeholders @PARM01..@PARM10).</summary>
Public Class CLS_PERFORMFILTERS

    ''' <summary>
    ''' The filter's text with @PARMnn replaced by the nn-th parameter as an SQL string literal
    ''' (quotes doubled); a placeholder without a parameter becomes ''. "" when the filter does not
    ''' exist. The Boolean argument is accepted and not used.
    ''' </summary>
    Public Shared Function GetTemplateFilterString(filterId As Integer, params As ArrayList, b As Boolean) As String
        Dim v = SqlHelper.ExecuteScalar("SELECT FilterText FROM eBookFilters WHERE Id = @p0", filterId)
        If v Is Nothing OrElse IsDBNull(v) Then Return ""
        Dim text As String = CStr(v)
        For i As Integer = 10 To 1 Step -1
            Dim value As String = ""
            If params IsNot Nothing AndAlso i <= params.Count AndAlso params(i - 1) IsNot Nothing Then value = CStr(params(i - 1))
            text = Replace(text, "@PARM" & Format(i, "00"), "'" & value.Replace("'", "''") & "'", 1, -1, CompareMethod.Text)
        Next
        Return text.Trim()
    End Function

End Class
