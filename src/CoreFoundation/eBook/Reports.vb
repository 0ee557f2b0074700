' A report is a stored SELECT (eBookReports.Query) whose @p0, @p1 ... take the caller's parameters.
Imports LORVAVEX.PROCNASA.DataAccess

Namespace Global.LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

    Public Class CLS_ReportInfo
        Public Property Id As Integer
        Public Property Key As String = ""
        Public Property Title As String = ""
        Public Property Query As String = ""
    End Class

    ''' <summary>A variable (question) that a report asks for.</summary>
    Public Class CLS_ReportQuestionInfo
        Public Property Id As Integer
        Public Property ReportId As Integer
        Public Property Name As String = ""
        Public Property Question As String = ""
    End Class

End Namespace

Namespace Global.LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer

    ''' <summary>
    ''' Each call runs its own query and builds new objects; a lookup that finds no row returns
    ''' Nothing, and GetReportName turns that into "".
    ''' </summary>
    Public Class CLS_ReportBAL

        Public Function GetReportName(id As Integer) As String
            Dim report = GetReport(id)
            Return If(report Is Nothing, "", report.Title)
        End Function

        ''' <summary>The report with this key, or Nothing.</summary>
        Public Function GetReport(key As String) As EntityObjects.CLS_ReportInfo
            ' Nothing becomes "" and only the argument is trimmed, so " abc " matches a stored Key
            ' of "abc" but not one stored with surrounding spaces.
            Return ToInfo(SqlHelper.ExecuteDataTable("SELECT * FROM eBookReports WHERE [Key] = @p0", If(key, "").Trim))
        End Function

        ''' <summary>The report with this id, or Nothing.</summary>
        Friend Function GetReport(id As Integer) As EntityObjects.CLS_ReportInfo
            Return ToInfo(SqlHelper.ExecuteDataTable("SELECT * FROM eBookReports WHERE Id = @p0", id))
        End Function

        ''' <summary>
        ''' Variables come back in Id order, or as an empty list when the report has none; ReportId
        ''' is copied from the argument, not read from the row.
        ''' </summary>
        Public Function GetReportVariables(id As Integer) As List(Of EntityObjects.CLS_ReportQuestionInfo)
            Dim result As New List(Of EntityObjects.CLS_ReportQuestionInfo)
            For Each row As DataRow In SqlHelper.ExecuteDataTable("SELECT * FROM eBookReportVariables WHERE ReportId = @p0 ORDER BY Id", id).Rows
                result.Add(New EntityObjects.CLS_ReportQuestionInfo With {.Id = RInt(row, "Id"), .ReportId = id, .Name = RStr(row, "Name"), .Question = RStr(row, "Question")})
            Next
            Return result
        End Function

        ''' <summary>
        ''' Only the first row counts; missing or DBNull columns give "" or 0 through the DbRow
        ''' readers, so Id is 0 when the table has no Id column.
        ''' </summary>
        Private Shared Function ToInfo(dt As DataTable) As EntityObjects.CLS_ReportInfo
            Dim row = FirstRow(dt)
            If row Is Nothing Then Return Nothing
            Return New EntityObjects.CLS_ReportInfo With {.Id = RInt(row, "Id"), .Key = RStr(row, "Key"), .Title = RStr(row, "Title"), .Query = RStr(row, "Query")}
        End Function
    End Class

End Namespace
