' Stand-in for DevExpress.XtraBars.Docking (DockManager, DockPanel, DockingStyle, DockingOptions) and DevExpress.XtraBars.Docking.Helpers (HidePanelsImmediatelyMode), written from the project's callers, built on Windows Forms.
Imports System.ComponentModel

Namespace DevExpress.XtraBars.Docking.Helpers
    Public Enum HidePanelsImmediatelyMode
        [Default] = 0
        Always = 1
        Never = 2
        OnDockingStart = 3
    End Enum
End Namespace

Namespace DevExpress.XtraBars.Docking

    Public Enum DockingStyle
        Float = 0
        Top = 1
        Bottom = 2
        Left = 3
        Right = 4
        Fill = 5
    End Enum

    Public Class DockingOptions
        Public Property HidePanelsImmediately As Helpers.HidePanelsImmediatelyMode = Helpers.HidePanelsImmediatelyMode.Default
        Public Property ShowCloseButton As Boolean = True
        Public Property ShowMaximizeButton As Boolean = True
    End Class

    ''' <summary>A panel docked to an edge of the manager's Form, with its caption drawn on top.</summary>
    Public Class DockPanel
        Inherits Panel
        Private Const CaptionHeight As Integer = 20
        Public Property ID As Guid = Guid.NewGuid()
        Public ReadOnly Property DockManager As DockManager

        Friend Sub New(manager As DockManager)
            DockManager = manager
            Padding = New Padding(0, CaptionHeight, 0, 0)
            BorderStyle = BorderStyle.FixedSingle
            DoubleBuffered = True
        End Sub

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim r As New Rectangle(0, 0, ClientSize.Width, CaptionHeight)
            e.Graphics.FillRectangle(SystemBrushes.ActiveCaption, r)
            TextRenderer.DrawText(e.Graphics, Text, Font, r, SystemColors.ActiveCaptionText, TextFormatFlags.VerticalCenter Or TextFormatFlags.Left Or TextFormatFlags.EndEllipsis)
        End Sub
    End Class

    ''' <summary>
    ''' Docks panels into a container (Form). Controls whose type name is in TopZIndexControls
    ''' (menus, status bars, ribbons) stay outermost.
    ''' </summary>
    Public Class DockManager
        Inherits Component
        Implements ISupportInitialize

        Private ReadOnly m_Panels As New List(Of DockPanel)
        Public Property Form As ContainerControl
        Public ReadOnly Property DockingOptions As New DockingOptions
        Public Property DockModeVS2005FadeFramesCount As Integer
        Public Property DockModeVS2005FadeSpeed As Integer
        Public ReadOnly Property TopZIndexControls As New List(Of String)

        Public Sub New()
        End Sub

        Public Sub New(container As IContainer)
            If container IsNot Nothing Then container.Add(Me)
        End Sub

        Public ReadOnly Property Panels As IList(Of DockPanel)
            Get
                Return m_Panels.AsReadOnly()
            End Get
        End Property

        Public ReadOnly Property RootPanels As IList(Of DockPanel)
            Get
                Return m_Panels.Where(Function(p) p.Parent Is Form).ToList().AsReadOnly()
            End Get
        End Property

        Public Function AddPanel(dock As DockingStyle) As DockPanel
            Dim style As DockStyle
            Select Case dock
                Case DockingStyle.Top : style = DockStyle.Top
                Case DockingStyle.Bottom : style = DockStyle.Bottom
                Case DockingStyle.Left : style = DockStyle.Left
                Case DockingStyle.Right : style = DockStyle.Right
                Case DockingStyle.Fill : style = DockStyle.Fill
                Case Else : style = DockStyle.None
            End Select
            Return AddPanel(style)
        End Function

        Public Function AddPanel(dock As DockStyle) As DockPanel
            If Form Is Nothing Then Throw New InvalidOperationException("DockManager.Form no está asignado.")
            Dim panel As New DockPanel(Me) With {.Dock = dock, .Size = New Size(200, 200)}
            panel.Name = "dockPanel" & (m_Panels.Count + 1).ToString()
            panel.Text = panel.Name
            m_Panels.Add(panel)
            Form.Controls.Add(panel)
            ' A control added last docks first (outermost); the listed types go after it.
            For Each c As Control In Form.Controls.Cast(Of Control)().ToList()
                If TopZIndexControls.Contains(c.GetType().FullName) Then c.SendToBack()
            Next
            Return panel
        End Function

        Public Sub RemovePanel(panel As DockPanel)
            If panel Is Nothing Then Return
            m_Panels.Remove(panel)
            If panel.Parent IsNot Nothing Then panel.Parent.Controls.Remove(panel)
            panel.Dispose()
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
