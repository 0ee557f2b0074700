Imports LORVAVEX.PROCNASA.DataAccess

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
            Dialogs.AddOkCancel(frm, False)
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
    Private ReadOnly grid As DataGridView = Dialogs.NewListGrid()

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
