' Stand-in for DevExpress.XtraBars.Docking (DockManager, DockPanel, DockingStyle, DockingOptions) and DevExpress.XtraBars.Docking.Helpers (HidePanelsImmediatelyMode), written from the project's callers, built on Windows Forms.
Imports System.ComponentModel
Imports DevExpress.Utils

Namespace DevExpress.XtraBars.Docking.Helpers
    Public Enum HidePanelsImmediatelyMode
        OnDockingStart = 3
    End Enum
End Namespace

Namespace DevExpress.XtraBars.Docking

    ''' <summary>An edge to dock to (same value as the DockStyle).</summary>
    Public Enum DockingStyle
        Right = 4
    End Enum

    Public Class DockingOptions
        Public Property HidePanelsImmediately As Helpers.HidePanelsImmediatelyMode
        Public Property ShowCloseButton As Boolean = True
        Public Property ShowMaximizeButton As Boolean = True
    End Class

    ''' <summary>A panel docked to an edge of the manager's Form, with its caption drawn on top.</summary>
    Public Class DockPanel
        Inherits CaptionPanel
        Private Const CaptionHeight As Integer = 20

        Friend Sub New()
            Padding = New Padding(0, CaptionHeight, 0, 0)
            BorderStyle = BorderStyle.FixedSingle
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
        Inherits InitializableComponent

        Private m_Count As Integer
        Public Property Form As ContainerControl
        Public ReadOnly Property DockingOptions As New DockingOptions
        Public Property DockModeVS2005FadeFramesCount As Integer
        Public Property DockModeVS2005FadeSpeed As Integer
        Public ReadOnly Property TopZIndexControls As New List(Of String)

        Public Sub New(Optional container As IContainer = Nothing)
            If container IsNot Nothing Then container.Add(Me)
        End Sub

        Public Function AddPanel(dock As DockingStyle) As DockPanel
            If Form Is Nothing Then Throw New InvalidOperationException("DockManager.Form no está asignado.")
            m_Count += 1
            Dim panel As New DockPanel With {.Dock = CType(dock, DockStyle), .Size = New Size(200, 200), .Name = "dockPanel" & m_Count}
            panel.Text = panel.Name
            Form.Controls.Add(panel)
            ' A control added last docks first (outermost); the listed types go after it.
            For Each c As Control In Form.Controls.Cast(Of Control)().ToList()
                If TopZIndexControls.Contains(c.GetType().FullName) Then c.SendToBack()
            Next
            Return panel
        End Function
    End Class

End Namespace
