Imports EOI = LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks

''' <summary>A complementary grid of a template page: shows the rows of its Query.</summary>
Public Class CTRL_ComplementaryDataGridView
    Inherits DataGridView

    Private ReadOnly m_Info As EOI.CLS_ComplementaryTemplateControlInfo
    ''' <summary>
    ''' Set by RefreshData on every call, so OnCreateControl runs the query only if nothing has
    ''' refreshed the grid before the control is first created.
    ''' </summary>
    Private m_Loaded As Boolean

    Public Property DocumentUI As CLS_Book_Document

    Public Sub New(info As EOI.CLS_ComplementaryTemplateControlInfo)
        m_Info = info
        Me.ReadOnly = True
        AllowUserToAddRows = False
        AllowUserToDeleteRows = False
        AutoGenerateColumns = True
        RowHeadersVisible = False
        BackgroundColor = SystemColors.Window
        If info IsNot Nothing Then
            Name = info.Name
            ' A non-positive width or height keeps the default size. For example, a width of 300
            ' and a height of 0 leaves the size unchanged.
            If info.Width > 0 AndAlso info.Height > 0 Then Size = New Size(info.Width, info.Height)
        End If
    End Sub

    Protected Overrides Sub OnCreateControl()
        MyBase.OnCreateControl()
        ' The query runs lazily, when the control is first created, instead of in the constructor.
        If Not m_Loaded Then RefreshData()
    End Sub

    ''' <summary>Runs the query again and shows its rows.</summary>
    Public Sub RefreshData()
        ' Set before the checks below, so a missing query or a failed one still counts as loaded
        ' and is not retried automatically.
        m_Loaded = True
        If m_Info Is Nothing OrElse String.IsNullOrWhiteSpace(m_Info.Query) Then Exit Sub
        Try
            ' AutoGenerateColumns is on, so the grid takes its columns from whatever table the
            ' query returns.
            DataSource = Global.LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDataTable(m_Info.Query)
        Catch ex As Exception
            ' On failure the previous DataSource stays, and the error only goes to the trace
            ' output.
            Trace.WriteLine(String.Format("CTRL_ComplementaryDataGridView {0}: {1}", m_Info.Name, ex.Message))
        End Try
    End Sub
End Class

Namespace Controls

    ''' <summary>A complementary label of a template page: shows its Caption.</summary>
    Public Class CTRL_ComplementaryLabelXtraUserControl
        Inherits DevExpress.XtraEditors.XtraUserControl

        Private ReadOnly lblCaption As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}
        Private m_Config As EOI.CLS_ComplementaryTemplateControlInfo

        Public Sub New()
            Controls.Add(lblCaption)
        End Sub

        Public Property ControlConfig As EOI.CLS_ComplementaryTemplateControlInfo
            Get
                Return m_Config
            End Get
            Set(value As EOI.CLS_ComplementaryTemplateControlInfo)
                m_Config = value
                ' A null configuration clears the caption.
                lblCaption.Text = If(value IsNot Nothing, value.Caption, "")
                ' A configuration without a name keeps the control's previous Name.
                If value IsNot Nothing AndAlso Not String.IsNullOrEmpty(value.Name) Then Name = value.Name
            End Set
        End Property
    End Class

End Namespace
