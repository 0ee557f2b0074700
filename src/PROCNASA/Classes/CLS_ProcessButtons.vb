Imports DevExpress.XtraBars.Docking
Imports LORVAVEX.PROCNASA.DataAccess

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
                For Each saved In stored.Where(Function(p) p.@Caption = panel.Text)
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
