' Stand-in for DevExpress.XtraBars (BarItem, BarButtonItem, BarStaticItem, BarEditItem, BarItemVisibility, ItemClickEventArgs) and DevExpress.XtraBars.Ribbon (RibbonControl, RibbonPage, RibbonPageGroup, RibbonStatusBar), written from the project's callers, built on Windows Forms.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Repository

Namespace DevExpress.XtraBars

    ''' <summary>
    ''' Only Always and Never exist here; DevExpress also has OnlyInCustomizing and OnlyInRuntime,
    ''' which code built against this stub cannot name.
    ''' </summary>
    Public Enum BarItemVisibility
        Always = 0
        Never = 1
    End Enum

    ''' <summary>
    ''' Carries no Item or Link property, unlike the DevExpress class, so a handler finds the
    ''' clicked item only through the sender.
    ''' </summary>
    Public Class ItemClickEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>
    ''' Only LargeImageIndex exists here, and nothing in this stub reads it; the DevExpress ribbon
    ''' draws the image it selects, while these ribbon buttons show text only.
    ''' </summary>
    Public Class BarItemImageOptions
        Public Property LargeImageIndex As Integer = -1
    End Class

    ''' <summary>
    ''' A command shown by ribbons and status bars (or by none). PerformClick raises ItemClick when
    ''' Enabled. Every change of what is shown raises Changed, which the views follow.
    ''' </summary>
    Public MustInherit Class BarItem
        Inherits Component

        Private m_Caption As String = ""
        Private m_Enabled As Boolean = True
        Private m_Visibility As BarItemVisibility = BarItemVisibility.Always
        Private m_SuperTip As SuperToolTip
        Public Property Name As String = ""
        Public Property Id As Integer
        Public ReadOnly Property ImageOptions As New BarItemImageOptions
        Public Event ItemClick(sender As Object, e As ItemClickEventArgs)
        Friend Event Changed As EventHandler

        Public Property Caption As String
            Get
                Return m_Caption
            End Get
            Set(value As String)
                m_Caption = If(value, "") : OnChanged()
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return m_Enabled
            End Get
            Set(value As Boolean)
                m_Enabled = value : OnChanged()
            End Set
        End Property

        Public Property Visibility As BarItemVisibility
            Get
                Return m_Visibility
            End Get
            Set(value As BarItemVisibility)
                m_Visibility = value : OnChanged()
            End Set
        End Property

        Public Property SuperTip As SuperToolTip
            Get
                Return m_SuperTip
            End Get
            Set(value As SuperToolTip)
                m_SuperTip = value : OnChanged()
            End Set
        End Property

        Friend ReadOnly Property IsShown As Boolean
            Get
                Return m_Visibility = BarItemVisibility.Always
            End Get
        End Property

        Public Sub PerformClick()
            If m_Enabled Then RaiseEvent ItemClick(Me, New ItemClickEventArgs())
        End Sub

        Protected Sub OnChanged()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class BarButtonItem
        Inherits BarItem
    End Class

    Public Class BarStaticItem
        Inherits BarItem
    End Class

    ''' <summary>A bar item that shows an editor (a progress bar when Edit is a RepositoryItemProgressBar).</summary>
    Public Class BarEditItem
        Inherits BarItem
        Private m_EditValue As Object
        Private m_Edit As RepositoryItem

        Public Property EditValue As Object
            Get
                Return m_EditValue
            End Get
            Set(value As Object)
                m_EditValue = value : OnChanged()
            End Set
        End Property

        Public Property Edit As RepositoryItem
            Get
                Return m_Edit
            End Get
            Set(value As RepositoryItem)
                m_Edit = value : OnChanged()
            End Set
        End Property
    End Class

    ''' <summary>Runs an action on the UI thread of a control (directly when already on it).</summary>
    Friend Module UiThread
        Friend Sub Run(target As Control, action As Action)
            If target Is Nothing OrElse target.IsDisposed Then Return
            If target.InvokeRequired Then
                If target.IsHandleCreated Then target.BeginInvoke(action)
            Else
                action()
            End If
        End Sub
    End Module

    ''' <summary>The views shown for bar items: each is updated (on the owner's UI thread) when its item changes.</summary>
    Friend Class ItemViews(Of TView)
        Private ReadOnly m_Owner As Control
        Private ReadOnly m_Update As Action(Of BarItem, TView)
        Private ReadOnly m_Views As New List(Of Tuple(Of BarItem, TView))

        Friend Sub New(owner As Control, update As Action(Of BarItem, TView))
            m_Owner = owner : m_Update = update
        End Sub

        Friend Sub Clear()
            For Each v In m_Views
                RemoveHandler v.Item1.Changed, AddressOf ItemChanged
            Next
            m_Views.Clear()
        End Sub

        Friend Sub Add(item As BarItem, view As TView)
            m_Views.Add(Tuple.Create(item, view))
            AddHandler item.Changed, AddressOf ItemChanged
            m_Update(item, view)
        End Sub

        Private Sub ItemChanged(sender As Object, e As EventArgs)
            UiThread.Run(m_Owner, Sub()
                                      For Each v In m_Views.Where(Function(t) t.Item1 Is sender).ToList()
                                          m_Update(v.Item1, v.Item2)
                                      Next
                                  End Sub)
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraBars.Ribbon

    ''' <summary>A list that raises Changed when it changes or when a RibbonPart in it does.</summary>
    Public Class RibbonList(Of T)
        Inherits Collection(Of T)
        Friend Event Changed As EventHandler

        Private Sub Relay(sender As Object, e As EventArgs)
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Private Sub Hook(item As T, add As Boolean)
            Dim p = TryCast(item, RibbonPart)
            If p Is Nothing Then Return
            If add Then AddHandler p.Changed, AddressOf Relay Else RemoveHandler p.Changed, AddressOf Relay
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As T)
            MyBase.InsertItem(index, item)
            Hook(item, True)
            Relay(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Hook(Me(index), False)
            MyBase.RemoveItem(index)
            Relay(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub ClearItems()
            For Each i In Me
                Hook(i, False)
            Next
            MyBase.ClearItems()
            Relay(Me, EventArgs.Empty)
        End Sub

        Public Sub AddRange(items As IEnumerable(Of T))
            For Each i In items
                Add(i)
            Next
        End Sub
    End Class

    ''' <summary>A page or group: raises Changed when its Text or its list changes.</summary>
    Public MustInherit Class RibbonPart
        Inherits Component
        Private m_Text As String = ""
        Public Property Name As String = ""
        Friend Event Changed As EventHandler

        Public Property Text As String
            Get
                Return m_Text
            End Get
            Set(value As String)
                m_Text = value : OnChanged()
            End Set
        End Property

        Protected Sub OnChanged()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class RibbonPageGroup
        Inherits RibbonPart
        ''' <summary>
        ''' Holds the BarItem objects themselves; in DevExpress ItemLinks holds BarItemLink objects
        ''' and its Add returns the new link, while Add here returns nothing.
        ''' </summary>
        Public ReadOnly Property ItemLinks As New RibbonList(Of BarItem)
        Public Sub New()
            AddHandler ItemLinks.Changed, Sub() OnChanged()
        End Sub
    End Class

    Public Class RibbonPage
        Inherits RibbonPart
        Public ReadOnly Property Groups As New RibbonList(Of RibbonPageGroup)
        Public Sub New()
            AddHandler Groups.Changed, Sub() OnChanged()
        End Sub
    End Class

    ''' <summary>A ribbon's button: a click runs its item and leaves the focus where it was.</summary>
    Friend Class RibbonButton
        Inherits Button
        Public Sub New()
            SetStyle(ControlStyles.Selectable, False)
        End Sub
    End Class

    ''' <summary>
    ''' A ribbon docked at the top: one tab per page, each group a framed row of buttons, one
    ''' button per item link. A button runs its item's PerformClick; Enabled, Caption and
    ''' Visibility changes show at once.
    ''' </summary>
    Public Class RibbonControl
        Inherits Control

        Private Const ButtonHeight As Integer = 58
        Private ReadOnly m_Tabs As New TabControl With {.Dock = DockStyle.Fill}
        Private ReadOnly m_ToolTip As New ToolTip()
        Private ReadOnly m_Views As ItemViews(Of Button)
        Public ReadOnly Property Pages As New RibbonList(Of RibbonPage)

        Public Sub New()
            m_Views = New ItemViews(Of Button)(Me, AddressOf UpdateButton)
            Dock = DockStyle.Top
            Height = ButtonHeight + 80
            Controls.Add(m_Tabs)
            AddHandler Pages.Changed, Sub() UiThread.Run(Me, AddressOf Rebuild)
        End Sub

        Private Sub Rebuild()
            Dim selected As Integer = m_Tabs.SelectedIndex
            m_Views.Clear()
            Dim oldPages = m_Tabs.TabPages.Cast(Of TabPage)().ToList()
            m_Tabs.TabPages.Clear()
            For Each tp In oldPages
                tp.Dispose()
            Next
            For Each page As RibbonPage In Pages
                Dim tp As New TabPage(page.Text) With {.Name = page.Name, .AutoScroll = True}
                For Each group As RibbonPageGroup In page.Groups
                    Dim box As New GroupBox With {.Text = group.Text, .Name = group.Name}
                    tp.Controls.Add(box)
                    For Each item As BarItem In group.ItemLinks
                        Dim b As New RibbonButton With {.Tag = item, .TextImageRelation = TextImageRelation.ImageAboveText, .FlatStyle = FlatStyle.Flat}
                        b.FlatAppearance.BorderSize = 0
                        AddHandler b.Click, Sub(s, e) DirectCast(DirectCast(s, Control).Tag, BarItem).PerformClick()
                        box.Controls.Add(b)
                        m_Views.Add(item, b)
                    Next
                Next
                m_Tabs.TabPages.Add(tp)
            Next
            Arrange()
            If selected >= 0 AndAlso selected < m_Tabs.TabPages.Count Then m_Tabs.SelectedIndex = selected
        End Sub

        Private Sub UpdateButton(item As BarItem, b As Button)
            b.Text = item.Caption
            b.Enabled = item.Enabled
            b.Visible = item.IsShown
            m_ToolTip.SetToolTip(b, If(item.SuperTip IsNot Nothing, item.SuperTip.ToString(), item.Caption))
            Dim w As Integer = TextRenderer.MeasureText(item.Caption, b.Font).Width + 14
            b.Size = New Size(Math.Max(56, Math.Min(w, 96)), ButtonHeight)
            Arrange()
        End Sub

        ''' <summary>Lays the shown buttons of each group in a row, sizes its frame, and puts the frames side by side.</summary>
        Private Sub Arrange()
            For Each tp As TabPage In m_Tabs.TabPages
                Dim x As Integer = 3
                For Each box As Control In tp.Controls
                    Dim bx As Integer = 4
                    For Each b As Control In box.Controls
                        ' A button counts when its item is shown, even before the frame itself is visible.
                        If DirectCast(b.Tag, BarItem).IsShown Then b.Location = New Point(bx, 16) : bx += b.Width + 2
                    Next
                    box.Bounds = New Rectangle(x, 0, Math.Max(bx + 2, TextRenderer.MeasureText(box.Text, box.Font).Width + 16), ButtonHeight + 22)
                    x += box.Width + 3
                Next
            Next
        End Sub
    End Class

    ''' <summary>
    ''' A status bar that shows item links: a BarStaticItem as its caption, a BarEditItem whose Edit
    ''' is a RepositoryItemProgressBar as a progress bar at its EditValue, other items as buttons.
    ''' </summary>
    Public Class RibbonStatusBar
        Inherits StatusStrip

        Private ReadOnly m_Views As ItemViews(Of ToolStripItem)
        Public ReadOnly Property ItemLinks As New RibbonList(Of BarItem)

        Public Sub New()
            m_Views = New ItemViews(Of ToolStripItem)(Me, AddressOf UpdateView)
            AddHandler ItemLinks.Changed, Sub() UiThread.Run(Me, AddressOf Rebuild)
        End Sub

        Private Sub Rebuild()
            m_Views.Clear()
            Items.Clear()
            For Each item As BarItem In ItemLinks
                Dim view As ToolStripItem
                Dim editItem = TryCast(item, BarEditItem)
                If editItem IsNot Nothing AndAlso TypeOf editItem.Edit Is RepositoryItemProgressBar Then
                    view = New ToolStripProgressBar With {.AutoSize = False, .Width = 150}
                ElseIf TypeOf item Is BarStaticItem OrElse editItem IsNot Nothing Then
                    view = New ToolStripStatusLabel With {.TextAlign = ContentAlignment.MiddleLeft}
                Else
                    view = New ToolStripButton()
                    AddHandler view.Click, Sub(s, e) DirectCast(DirectCast(s, ToolStripItem).Tag, BarItem).PerformClick()
                End If
                view.Tag = item
                Items.Add(view)
                m_Views.Add(item, view)
            Next
        End Sub

        Private Shared Sub UpdateView(item As BarItem, view As ToolStripItem)
            view.Visible = item.IsShown
            view.Enabled = item.Enabled
            If item.SuperTip IsNot Nothing Then view.ToolTipText = item.SuperTip.ToString()
            Dim bar = TryCast(view, ToolStripProgressBar)
            If bar IsNot Nothing Then
                Dim edit = DirectCast(DirectCast(item, BarEditItem).Edit, RepositoryItemProgressBar)
                bar.Minimum = Math.Min(edit.Minimum, edit.Maximum)
                bar.Maximum = Math.Max(edit.Minimum, edit.Maximum)
                Dim value As Integer = bar.Minimum
                Dim raw As Object = DirectCast(item, BarEditItem).EditValue
                Try
                    If raw IsNot Nothing AndAlso Not TypeOf raw Is DBNull Then value = Convert.ToInt32(raw)
                Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
                End Try
                bar.Value = Math.Max(bar.Minimum, Math.Min(bar.Maximum, value))
            ElseIf TypeOf item Is BarEditItem Then
                view.Text = Convert.ToString(DirectCast(item, BarEditItem).EditValue)
            Else
                view.Text = item.Caption
            End If
        End Sub
    End Class

End Namespace
