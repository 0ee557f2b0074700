' Part D: reports. A report is a stored SELECT (eBookReports.Query) whose @p0, @p1 ... take the caller's parameters.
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

    Public Class CLS_ReportBAL

        Public Function GetReportName(id As Integer) As String
            Dim report = GetReport(id)
            Return If(report Is Nothing, "", report.Title)
        End Function

        ''' <summary>The report with this key, or Nothing.</summary>
        Public Function GetReport(key As String) As EntityObjects.CLS_ReportInfo
            Return ToInfo(SqlHelper.ExecuteDataTable("SELECT * FROM eBookReports WHERE [Key] = @p0", If(key, "").Trim))
        End Function

        ''' <summary>The report with this id, or Nothing.</summary>
        Friend Function GetReport(id As Integer) As EntityObjects.CLS_ReportInfo
            Return ToInfo(SqlHelper.ExecuteDataTable("SELECT * FROM eBookReports WHERE Id = @p0", id))
        End Function

        Public Function GetReportVariables(id As Integer) As List(Of EntityObjects.CLS_ReportQuestionInfo)
            Dim result As New List(Of EntityObjects.CLS_ReportQuestionInfo)
            For Each row As DataRow In SqlHelper.ExecuteDataTable("SELECT * FROM eBookReportVariables WHERE ReportId = @p0 ORDER BY Id", id).Rows
                result.Add(New EntityObjects.CLS_ReportQuestionInfo With {.Id = RInt(row, "Id"), .ReportId = id, .Name = RStr(row, "Name"), .Question = RStr(row, "Question")})
            Next
            Return result
        End Function

        Private Shared Function ToInfo(dt As DataTable) As EntityObjects.CLS_ReportInfo
            Dim row = FirstRow(dt)
            If row Is Nothing Then Return Nothing
            Return New EntityObjects.CLS_ReportInfo With {.Id = RInt(row, "Id"), .Key = RStr(row, "Key"), .Title = RStr(row, "Title"), .Query = RStr(row, "Query")}
        End Function
    End Class

End Namespace

''' <summary>Runs a report by id and shows its rows.</summary>
Public Class CLS_Report

    ''' <summary>Shows report reportId in a window; parameters fill @p0, @p1 ... of its query. The last argument is not used.</summary>
    Public Sub PerformReport(reportId As Integer, parameters As ArrayList, n As Integer)
        Dim info = New Global.LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL().GetReport(reportId)
        If info Is Nothing Then
            MessageBox.Show(String.Format("No existe el reporte {0}.", reportId), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using frm As New Form With {.Text = info.Title, .Size = New Size(900, 600), .StartPosition = FormStartPosition.CenterScreen}
            Dim viewer As New CTRL_ReportViewer(info, parameters) With {.Dock = DockStyle.Fill}
            frm.Controls.Add(viewer)
            PartsForms.AddOkCancel(frm, False)
            viewer.LoadReportData(New Hashtable)
            frm.ShowDialog()
        End Using
    End Sub

End Class

''' <summary>Shows the rows of a report: a title bar (the filter bar) over a grid.</summary>
Public Class CTRL_ReportViewer
    Inherits UserControl

    Private ReadOnly info As Global.LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo
    Private ReadOnly parameters As ArrayList
    Private ReadOnly grid As DataGridView = PartsForms.NewListGrid()

    Public FilterBarXtraUserControl1 As Control

    Public Sub New(info As Global.LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo, parameters As ArrayList)
        Me.info = info
        Me.parameters = If(parameters, New ArrayList)
        FilterBarXtraUserControl1 = New Label With {.Dock = DockStyle.Top, .Height = 24, .Text = info.Title, .Font = New Font(Font, FontStyle.Bold)}
        Controls.Add(grid)
        Controls.Add(FilterBarXtraUserControl1)
    End Sub

    ''' <summary>Runs the query with the constructor's parameters; each entry of values keeps only the rows whose column (the key) equals its value.</summary>
    Public Sub LoadReportData(values As Hashtable)
        Dim args As New List(Of Object)(parameters.Cast(Of Object))
        Dim sql = info.Query.Trim.TrimEnd(";"c)
        If values IsNot Nothing AndAlso values.Count > 0 Then
            Dim conditions As New List(Of String)
            For Each entry As DictionaryEntry In values
                conditions.Add(String.Format("[{0}] = @p{1}", entry.Key, args.Count))
                args.Add(entry.Value)
            Next
            sql = String.Format("SELECT * FROM ({0}) AS report WHERE {1}", sql, String.Join(" AND ", conditions))
        End If
        grid.DataSource = SqlHelper.ExecuteDataTable(sql, args.ToArray())
    End Sub

End Class
