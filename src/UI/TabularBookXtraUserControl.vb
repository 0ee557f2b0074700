' Part F: the integrator's controls: the list editor of a one-to-many page, the process buttons and stored layouts.
Imports DevExpress.XtraBars.Docking
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>
''' A book's header rows as a list (BookGridControl) with an editor of the current row (BookHeaderXtraUserControl1,
''' inside HeaderViewPanelControl, enabled while a row is added or edited). Set TemplateId and BookDataset, then BookId.
''' </summary>
Public Class TabularBookXtraUserControl
    Inherits DevExpress.XtraEditors.XtraUserControl

    Private ReadOnly toolbarPanel As New Panel With {.Dock = DockStyle.Top, .Height = 27}
    Private ReadOnly toolbar As New ToolStrip With {.Dock = DockStyle.Fill, .GripStyle = ToolStripGripStyle.Hidden}
    Public tsbAdd As New ToolStripButton With {.Name = "tsbAdd", .Text = "Agregar"}
    Public tsbEdit As New ToolStripButton With {.Name = "tsbEdit", .Text = "Editar"}
    Private ReadOnly tsbDelete As New ToolStripButton With {.Name = "tsbDelete", .Text = "Eliminar"}
    Private ReadOnly tsbAccept As New ToolStripButton With {.Name = "tsbAccept", .Text = "Aceptar", .Enabled = False}
    Public BookGridControl As DataGridView = PartsForms.NewListGrid()
    Public HeaderViewPanelControl As New Panel With {.Dock = DockStyle.Bottom, .Height = 160, .Enabled = False}
    Public BookHeaderXtraUserControl1 As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .FlowDirection = FlowDirection.TopDown}

    Private m_BookId As Integer
    Private m_HeaderFields As CLS_Template_Field_Collection

    Public Property BookDataset As CLS_BookDataset
    Public Property TemplateId As Integer

    ''' <summary>Setting it (after BookDataset) builds the list and the row editor.</summary>
    Public Property BookId As Integer
        Get
            Return m_BookId
        End Get
        Set(value As Integer)
            m_BookId = value
            LoadEditors()
        End Set
    End Property

    ''' <summary>The header fields of TemplateId (of the book's template when TemplateId is 0).</summary>
    Public Property HeaderFields As CLS_Template_Field_Collection
        Get
            If m_HeaderFields Is Nothing Then
                Dim template = If(TemplateId > 0, TemplateId, New CLS_Book().GetBook(m_BookId).TemplateId)
                m_HeaderFields = CLS_Template_Field_Collection.getTemplateFields(template, "E")
            End If
            Return m_HeaderFields
        End Get
        Set(value As CLS_Template_Field_Collection)
            m_HeaderFields = value
        End Set
    End Property

    Public Sub New()
        toolbar.Items.AddRange(New ToolStripItem() {tsbAdd, tsbEdit, tsbDelete, New ToolStripSeparator, tsbAccept})
        ' The toolbar sits one level inside this control: the integrator looks for it from tsbAdd.Owner.Parent upwards.
        toolbarPanel.Controls.Add(toolbar)
        HeaderViewPanelControl.Controls.Add(BookHeaderXtraUserControl1)
        Controls.Add(BookGridControl)
        Controls.Add(HeaderViewPanelControl)
        Controls.Add(toolbarPanel)
        AddHandler tsbAdd.Click, AddressOf AddRow
        AddHandler tsbEdit.Click, Sub() If CurrentRow() IsNot Nothing Then SetEditing(True)
        AddHandler tsbAccept.Click, AddressOf AcceptRow
        AddHandler tsbDelete.Click, AddressOf DeleteRow
        AddHandler BookGridControl.DataBindingComplete, AddressOf ConfigureColumns
    End Sub

    Private ReadOnly Property Table As DataTable
        Get
            Return If(BookDataset Is Nothing, Nothing, BookDataset.HeaderTable)
        End Get
    End Property

    Private Sub LoadEditors()
        If Table Is Nothing Then Return
        BookHeaderXtraUserControl1.Controls.Clear()
        For Each field In HeaderFields
            If field.Hide OrElse Not Table.Columns.Contains(field.FieldName) Then Continue For
            Dim editor As CTRL_BASE
            Select Case field.FieldType.Trim.ToUpper
                Case "CLAVE" : editor = New CTRL_CLAVE(field, Nothing)
                Case "NUMERO" : editor = New CTRL_NUMERO(field, Nothing)
                Case "FECHA" : editor = New CTRL_FECHA(field, Nothing)
                Case "SINO" : editor = New CTRL_CheckBox(field, Nothing)
                Case "ARCHIVO" : editor = New CTRL_FILE(field, Nothing)
                Case Else : editor = If(field.MultiLine, CType(New CTRL_MEMO(field, Nothing), CTRL_BASE), New CTRL_TEXTO(field, Nothing))
            End Select
            BookHeaderXtraUserControl1.Controls.Add(editor) ' placed first, so its binding follows the list's current row
            editor.BindTable(Table)
        Next
        BookGridControl.DataSource = Table
    End Sub

    ''' <summary>Keys and hidden fields are not listed; columns are titled with the fields' descriptions.</summary>
    Private Sub ConfigureColumns(sender As Object, e As DataGridViewBindingCompleteEventArgs)
        For Each column As DataGridViewColumn In BookGridControl.Columns
            Dim field = HeaderFields.FirstOrDefault(Function(f) String.Equals(f.FieldName, column.DataPropertyName, StringComparison.OrdinalIgnoreCase))
            column.Visible = Not column.DataPropertyName.Equals("CVE_ENC", StringComparison.OrdinalIgnoreCase) AndAlso (field Is Nothing OrElse Not field.Hide)
            If field IsNot Nothing AndAlso field.Description.Trim <> "" Then column.HeaderText = field.Description
        Next
    End Sub

    Private Function Manager() As CurrencyManager
        Return DirectCast(BookGridControl.BindingContext(Table), CurrencyManager)
    End Function

    Private Function CurrentRow() As DataRow
        If Table Is Nothing OrElse Manager().Position < 0 OrElse Manager().Count = 0 Then Return Nothing
        Return DirectCast(Manager().Current, DataRowView).Row
    End Function

    Private Sub SetEditing(editing As Boolean)
        HeaderViewPanelControl.Enabled = editing
        BookGridControl.Enabled = Not editing
        tsbAdd.Enabled = Not editing
        tsbEdit.Enabled = Not editing
        tsbDelete.Enabled = Not editing
        tsbAccept.Enabled = editing
    End Sub

    Private Sub AddRow(sender As Object, e As EventArgs)
        If Table Is Nothing Then Return
        Table.Rows.Add(Table.NewRow())
        Manager().Position = Manager().Count - 1
        SetEditing(True)
    End Sub

    Private Sub AcceptRow(sender As Object, e As EventArgs)
        Validate()
        If Table IsNot Nothing Then Manager().EndCurrentEdit()
        SetEditing(False)
    End Sub

    Private Sub DeleteRow(sender As Object, e As EventArgs)
        Dim row = CurrentRow()
        If row Is Nothing Then Return
        If MessageBox.Show("¿Desea eliminar el renglón seleccionado?", "Información", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            row.Delete()
        End If
    End Sub

End Class

Namespace Global.LORVAVEX.PROCNASA.Classes

    ''' <summary>A configured process button (table eBookProcessButtons).</summary>
    Public Class CLS_ButtonInfo
        Public Enum eProgramName
            Integrator = 0
        End Enum
        Public Enum eSectionProgramName
            CapturaInsumos = 0
        End Enum
        Public Property Caption As String = ""
        ''' <summary>The program to run.</summary>
        Public Property Process As String = ""
        ''' <summary>Its arguments; @NUM_DOC takes the document number (Funciones.parseParametros).</summary>
        Public Property Parameters As String = ""
    End Class

    ''' <summary>Buttons, grouped in dock panels, that run a configured process for the current document.</summary>
    Public Class CLS_ProcessButtons

        Public Event OnProcessButtonClick(e As CLS_ButtonInfo)

        ''' <summary>
        ''' Builds one dock panel per PanelCaption with the buttons configured for the program, its section and the
        ''' record id, and hands them to callback as "SHOWPROCESSBUTTONS" (Obj = List(Of DockPanel)); "ERROR" on failure.
        ''' </summary>
        Public Sub LoadProcessButtons(callback As Global.LORVAVEX.PROCNASA.BackgroundTask.CLS_BackgroundCallBack, program As CLS_ButtonInfo.eProgramName,
                                      section As CLS_ButtonInfo.eSectionProgramName, id As Integer)
            Try
                Dim dt = SqlHelper.ExecuteDataTable("SELECT * FROM eBookProcessButtons WHERE ProgramName = @p0 AND SectionName = @p1 AND ProgramId = @p2 ORDER BY PanelCaption, [Order], NUM_DOC",
                                                    program.ToString, section.ToString, id)
                Dim panels As New List(Of DockPanel)
                ' Panels are made by a manager of their own; AddProcessPanels moves them to the real one.
                Dim maker As New DockManager With {.Form = New ContainerControl}
                For Each group In dt.Rows.Cast(Of DataRow).GroupBy(Function(r) r("PanelCaption").ToString)
                    Dim panel = maker.AddPanel(DockingStyle.Right)
                    panel.Text = group.Key
                    panel.Width = 160
                    Dim flow As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .AutoScroll = True, .WrapContents = False}
                    For Each r In group
                        Dim info As New CLS_ButtonInfo With {.Caption = r("Caption").ToString, .Process = r("Process").ToString.Trim, .Parameters = r("Parameters").ToString}
                        Dim button As New Button With {.Text = info.Caption, .Width = 140, .Height = 28}
                        AddHandler button.Click, Sub() RaiseEvent OnProcessButtonClick(info)
                        flow.Controls.Add(button)
                    Next
                    panel.Controls.Add(flow)
                    panels.Add(panel)
                Next
                callback.FireEvent(New Global.LORVAVEX.PROCNASA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "SHOWPROCESSBUTTONS", .Obj = panels})
            Catch ex As Exception
                callback.FireEvent(New Global.LORVAVEX.PROCNASA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "ERROR", .StrValue = String.Format("LoadProcessButtons: {0}", ex.Message)})
            End Try
        End Sub

        ''' <summary>
        ''' Docks the panels on manager's form, each as the stored layout (xml), when there is one, says:
        ''' &lt;Layout&gt;&lt;Panel Caption="..." Dock="Left" Width="220" Height="..."/&gt;...&lt;/Layout&gt; (each attribute optional).
        ''' </summary>
        Public Sub AddProcessPanels(manager As DockManager, panels As List(Of DockPanel), xml As String)
            If manager Is Nothing OrElse manager.Form Is Nothing OrElse panels Is Nothing Then Return
            Dim stored = If(String.IsNullOrWhiteSpace(xml), New List(Of XElement), XElement.Parse(xml).Elements("Panel").ToList())
            For Each panel In panels
                For Each saved In stored.Where(Function(p) CStr(p.@Caption) = panel.Text)
                    If saved.@Dock IsNot Nothing Then panel.Dock = CType([Enum].Parse(GetType(DockStyle), saved.@Dock, True), DockStyle)
                    If saved.@Width IsNot Nothing Then panel.Width = CInt(saved.@Width)
                    If saved.@Height IsNot Nothing Then panel.Height = CInt(saved.@Height)
                Next
                manager.Form.Controls.Add(panel)
            Next
        End Sub

        ''' <summary>Runs the button's process for the document in row (its NUM_DOC goes into the parameters).</summary>
        Public Shared Sub PerformProcessButton(info As CLS_ButtonInfo, row As DataRow)
            If info Is Nothing OrElse row Is Nothing Then Return
            If Not IO.File.Exists(info.Process) Then
                MessageBox.Show("El proceso especificado no se encuentra", "Alerta", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return
            End If
            Process.Start(info.Process, Global.LORVAVEX.PROCNASA.Funciones.parseParametros(info.Parameters, row("NUM_DOC")))
        End Sub
    End Class

End Namespace

Namespace Global.LORVAVEX.MINETRA.WinForms.Common.Classes

    ''' <summary>Layouts of controls stored per form, control and key (table eBookControlsLayouts).</summary>
    Public Class CLS_ControlsLayouts

        ''' <summary>The stored layout, "" when there is none.</summary>
        Public Shared Function GetLayoutXml(formName As String, controlName As String, key As String) As String
            Dim v = SqlHelper.ExecuteScalar("SELECT LayoutXml FROM eBookControlsLayouts WHERE FormName = @p0 AND ControlName = @p1 AND [Key] = @p2",
                                            If(formName, ""), If(controlName, ""), If(key, ""))
            Return If(v Is Nothing OrElse IsDBNull(v), "", v.ToString)
        End Function

        ''' <summary>
        ''' Applies the stored layout, when there is one, to the layout's tabbed groups:
        ''' &lt;Layout&gt;&lt;TabbedGroup Name="..." Selected="page"&gt;&lt;Page Name="..."/&gt;...&lt;/TabbedGroup&gt;&lt;/Layout&gt;
        ''' puts the listed pages in that order, drops the pages it does not list and selects Selected.
        ''' </summary>
        Public Shared Sub RestoreLayout(formName As String, controlName As String, key As String, layout As DevExpress.XtraLayout.LayoutControl)
            Dim xml = GetLayoutXml(formName, controlName, key)
            If xml.Trim = "" OrElse layout Is Nothing Then Return
            For Each saved In XElement.Parse(xml).Elements("TabbedGroup")
                Dim tabbed = TryCast(layout.Items.FindByName(CStr(saved.@Name)), DevExpress.XtraLayout.TabbedControlGroup)
                If tabbed Is Nothing Then Continue For
                Dim order = saved.Elements("Page").Select(Function(p) CStr(p.@Name)).ToList()
                For Each page In tabbed.TabPages.Where(Function(p) Not order.Contains(p.Name))
                    tabbed.RemoveTabPage(page)
                Next
                For Each name In order
                    Dim page = tabbed.TabPages.FirstOrDefault(Function(p) p.Name = name)
                    If page IsNot Nothing Then tabbed.InsertTabPage(order.IndexOf(name), page)
                Next
                tabbed.SelectedTabPage = tabbed.TabPages.FirstOrDefault(Function(p) p.Name = CStr(saved.@Selected))
            Next
        End Sub

    End Class

End Namespace
