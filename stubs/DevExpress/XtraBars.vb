' Stand-in for DevExpress.XtraBars (BarItem, BarButtonItem, BarStaticItem, BarEditItem, BarItemVisibility, ItemClickEventArgs) and DevExpress.XtraBars.Ribbon (RibbonControl, RibbonPage, RibbonPageGroup, RibbonStatusBar), written from the project's callers, built on Windows Forms.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Repository

Namespace DevExpress.XtraBars

    Public Enum BarItemVisibility
        Always = 0
        Never = 1
        OnlyInRuntime = 2
        OnlyInCustomizing = 3
    End Enum

    Public Class ItemClickEventArgs
        Inherits EventArgs
        Public ReadOnly Property Item As BarItem
        Public Sub New(item As BarItem)
            Me.Item = item
        End Sub
    End Class

    Public Delegate Sub ItemClickEventHandler(sender As Object, e As ItemClickEventArgs)

    Public Class BarItemImageOptions
        Public Property ImageIndex As Integer = -1
        Public Property LargeImageIndex As Integer = -1
        Public Property Image As Image
        Public Property LargeImage As Image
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
        Public Property Tag As Object
        Public ReadOnly Property ImageOptions As New BarItemImageOptions
        Public Event ItemClick As ItemClickEventHandler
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
                Return m_Visibility = BarItemVisibility.Always OrElse m_Visibility = BarItemVisibility.OnlyInRuntime
            End Get
        End Property

        Public Sub PerformClick()
            If m_Enabled Then OnItemClick(New ItemClickEventArgs(Me))
        End Sub

        Protected Overridable Sub OnItemClick(e As ItemClickEventArgs)
            RaiseEvent ItemClick(Me, e)
        End Sub

        Protected Sub OnChanged()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Public Overrides Function ToString() As String
            Return If(m_Caption <> "", m_Caption, Name)
        End Function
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
        Public Property Width As Integer = 150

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

    ''' <summary>The items shown by a ribbon group or a status bar; raises Changed when it changes.</summary>
    Public Class BarItemLinkCollection
        Inherits Collection(Of BarItem)
        Friend Event Changed As EventHandler
        Protected Overrides Sub InsertItem(index As Integer, item As BarItem)
            MyBase.InsertItem(index, item) : RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index) : RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
        Protected Overrides Sub SetItem(index As Integer, item As BarItem)
            MyBase.SetItem(index, item) : RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
        Protected Overrides Sub ClearItems()
            MyBase.ClearItems() : RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
        Public Sub AddRange(items As IEnumerable(Of BarItem))
            For Each i As BarItem In items
                Add(i)
            Next
        End Sub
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

End Namespace

Namespace DevExpress.XtraBars.Ribbon

    Public Class RibbonPageGroup
        Inherits Component
        Private m_Text As String = ""
        Public Property Name As String = ""
        Public ReadOnly Property ItemLinks As New BarItemLinkCollection
        Friend Event Changed As EventHandler

        Public Sub New()
            AddHandler ItemLinks.Changed, Sub() RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
        Public Sub New(text As String)
            Me.New()
            m_Text = text
        End Sub

        Public Property Text As String
            Get
                Return m_Text
            End Get
            Set(value As String)
                m_Text = value : RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property
    End Class

    Public Class RibbonPageGroupCollection
        Inherits Collection(Of RibbonPageGroup)
        Friend Event Changed As EventHandler
        Private Sub Relay(sender As Object, e As EventArgs)
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As RibbonPageGroup)
            MyBase.InsertItem(index, item)
            AddHandler item.Changed, AddressOf Relay
            Relay(Me, EventArgs.Empty)
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            RemoveHandler Item(index).Changed, AddressOf Relay
            MyBase.RemoveItem(index)
            Relay(Me, EventArgs.Empty)
        End Sub
        Protected Overrides Sub ClearItems()
            For Each g As RibbonPageGroup In Me
                RemoveHandler g.Changed, AddressOf Relay
            Next
            MyBase.ClearItems()
            Relay(Me, EventArgs.Empty)
        End Sub
        Public Sub AddRange(groups As IEnumerable(Of RibbonPageGroup))
            For Each g As RibbonPageGroup In groups
                Add(g)
            Next
        End Sub
    End Class

    Public Class RibbonPage
        Inherits Component
        Private m_Text As String = ""
        Public Property Name As String = ""
        Public ReadOnly Property Groups As New RibbonPageGroupCollection
        Friend Event Changed As EventHandler

        Public Sub New()
            AddHandler Groups.Changed, Sub() RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
        Public Sub New(text As String)
            Me.New()
            m_Text = text
        End Sub

        Public Property Text As String
            Get
                Return m_Text
            End Get
            Set(value As String)
                m_Text = value : RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property
    End Class

    Public Class RibbonPageCollection
        Inherits Collection(Of RibbonPage)
        Friend Event Changed As EventHandler
        Private Sub Relay(sender As Object, e As EventArgs)
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
        Protected Overrides Sub InsertItem(index As Integer, item As RibbonPage)
            MyBase.InsertItem(index, item)
            AddHandler item.Changed, AddressOf Relay
            Relay(Me, EventArgs.Empty)
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            RemoveHandler Item(index).Changed, AddressOf Relay
            MyBase.RemoveItem(index)
            Relay(Me, EventArgs.Empty)
        End Sub
        Protected Overrides Sub ClearItems()
            For Each p As RibbonPage In Me
                RemoveHandler p.Changed, AddressOf Relay
            Next
            MyBase.ClearItems()
            Relay(Me, EventArgs.Empty)
        End Sub
        Public Sub AddRange(pages As IEnumerable(Of RibbonPage))
            For Each p As RibbonPage In pages
                Add(p)
            Next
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
        Private ReadOnly m_Views As New List(Of Tuple(Of BarItem, Control))
        Private m_Rebuilding As Boolean
        Public ReadOnly Property Pages As New RibbonPageCollection
        ''' <summary>Every item of the ribbon (items shown through links need not be listed here).</summary>
        Public ReadOnly Property Items As New List(Of BarItem)
        Private m_LargeImages As ImageCollection

        Public Sub New()
            Dock = DockStyle.Top
            Height = ButtonHeight + 80
            Controls.Add(m_Tabs)
            AddHandler Pages.Changed, Sub() UiThread.Run(Me, AddressOf Rebuild)
        End Sub

        Public Property LargeImages As ImageCollection
            Get
                Return m_LargeImages
            End Get
            Set(value As ImageCollection)
                m_LargeImages = value : Rebuild()
            End Set
        End Property

        Public Property SelectedPage As RibbonPage
            Get
                Dim i As Integer = m_Tabs.SelectedIndex
                Return If(i >= 0 AndAlso i < Pages.Count, Pages(i), Nothing)
            End Get
            Set(value As RibbonPage)
                Dim i As Integer = Pages.IndexOf(value)
                If i >= 0 AndAlso i < m_Tabs.TabPages.Count Then m_Tabs.SelectedIndex = i
            End Set
        End Property

        Private Sub Rebuild()
            If m_Rebuilding Then Return
            m_Rebuilding = True
            Try
                Dim selected As Integer = m_Tabs.SelectedIndex
                For Each v In m_Views
                    RemoveHandler v.Item1.Changed, AddressOf ItemChanged
                Next
                m_Views.Clear()
                Dim oldPages = m_Tabs.TabPages.Cast(Of TabPage)().ToList()
                m_Tabs.TabPages.Clear()
                For Each tp In oldPages
                    tp.Dispose()
                Next
                For Each page As RibbonPage In Pages
                    Dim tp As New TabPage(page.Text) With {.Name = page.Name, .AutoScroll = True}
                    Dim x As Integer = 3
                    For Each group As RibbonPageGroup In page.Groups
                        Dim box As New GroupBox With {.Text = group.Text, .Name = group.Name, .Location = New Point(x, 0)}
                        For Each item As BarItem In group.ItemLinks
                            Dim b As New Button With {.Tag = item, .TextImageRelation = TextImageRelation.ImageAboveText, .FlatStyle = FlatStyle.Flat}
                            b.FlatAppearance.BorderSize = 0
                            AddHandler b.Click, Sub(s, e) DirectCast(DirectCast(s, Control).Tag, BarItem).PerformClick()
                            box.Controls.Add(b)
                            m_Views.Add(Tuple.Create(item, CType(b, Control)))
                            AddHandler item.Changed, AddressOf ItemChanged
                            UpdateButton(item, b)
                        Next
                        ArrangeGroup(box)
                        tp.Controls.Add(box)
                        x += box.Width + 3
                    Next
                    m_Tabs.TabPages.Add(tp)
                Next
                If selected >= 0 AndAlso selected < m_Tabs.TabPages.Count Then m_Tabs.SelectedIndex = selected
            Finally
                m_Rebuilding = False
            End Try
        End Sub

        Private Sub ItemChanged(sender As Object, e As EventArgs)
            UiThread.Run(Me, Sub()
                                 For Each v In m_Views.Where(Function(t) t.Item1 Is sender).ToList()
                                     UpdateButton(v.Item1, DirectCast(v.Item2, Button))
                                     If v.Item2.Parent IsNot Nothing Then ArrangeGroup(v.Item2.Parent)
                                 Next
                                 ArrangeGroups()
                             End Sub)
        End Sub

        Private Sub UpdateButton(item As BarItem, b As Button)
            b.Text = item.Caption
            b.Enabled = item.Enabled
            b.Visible = item.IsShown
            b.Image = Nothing
            Dim i As Integer = item.ImageOptions.LargeImageIndex
            If item.ImageOptions.LargeImage IsNot Nothing Then
                b.Image = item.ImageOptions.LargeImage
            ElseIf m_LargeImages IsNot Nothing AndAlso i >= 0 AndAlso i < m_LargeImages.Images.Count Then
                b.Image = m_LargeImages.Images(i)
            End If
            m_ToolTip.SetToolTip(b, If(item.SuperTip IsNot Nothing, item.SuperTip.ToString(), item.Caption))
            Dim w As Integer = TextRenderer.MeasureText(item.Caption, b.Font).Width + 14
            b.Size = New Size(Math.Max(56, Math.Min(w, 96)), ButtonHeight)
        End Sub

        ''' <summary>Lays the shown buttons of a group in a row and sizes the frame around them.</summary>
        Private Shared Sub ArrangeGroup(box As Control)
            Dim x As Integer = 4
            For Each b As Control In box.Controls
                ' A button counts when its item is shown, even before the frame itself is visible.
                If DirectCast(b.Tag, BarItem).IsShown Then
                    b.Location = New Point(x, 16)
                    x += b.Width + 2
                End If
            Next
            box.Size = New Size(Math.Max(x + 2, TextRenderer.MeasureText(box.Text, box.Font).Width + 16), ButtonHeight + 22)
        End Sub

        Private Sub ArrangeGroups()
            For Each tp As TabPage In m_Tabs.TabPages
                Dim x As Integer = 3
                For Each box As Control In tp.Controls
                    box.Left = x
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

        Private ReadOnly m_Views As New List(Of Tuple(Of BarItem, ToolStripItem))
        Public ReadOnly Property ItemLinks As New BarItemLinkCollection
        Public Property Ribbon As RibbonControl

        Public Sub New()
            AddHandler ItemLinks.Changed, Sub() UiThread.Run(Me, AddressOf Rebuild)
        End Sub

        Private Sub Rebuild()
            For Each v In m_Views
                RemoveHandler v.Item1.Changed, AddressOf ItemChanged
            Next
            m_Views.Clear()
            Items.Clear()
            For Each item As BarItem In ItemLinks
                Dim view As ToolStripItem
                Dim editItem = TryCast(item, BarEditItem)
                If editItem IsNot Nothing AndAlso TypeOf editItem.Edit Is RepositoryItemProgressBar Then
                    view = New ToolStripProgressBar With {.AutoSize = False, .Width = editItem.Width}
                ElseIf TypeOf item Is BarStaticItem OrElse TypeOf item Is BarEditItem Then
                    view = New ToolStripStatusLabel With {.TextAlign = ContentAlignment.MiddleLeft}
                Else
                    view = New ToolStripButton()
                    AddHandler view.Click, Sub(s, e) DirectCast(DirectCast(s, ToolStripItem).Tag, BarItem).PerformClick()
                End If
                view.Tag = item
                Items.Add(view)
                m_Views.Add(Tuple.Create(item, view))
                AddHandler item.Changed, AddressOf ItemChanged
                UpdateView(item, view)
            Next
        End Sub

        Private Sub ItemChanged(sender As Object, e As EventArgs)
            UiThread.Run(Me, Sub()
                                 For Each v In m_Views.Where(Function(t) t.Item1 Is sender).ToList()
                                     UpdateView(v.Item1, v.Item2)
                                 Next
                             End Sub)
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
                If raw IsNot Nothing AndAlso Not TypeOf raw Is DBNull Then
                    Try
                        value = Convert.ToInt32(raw)
                    Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
                        value = bar.Minimum
                    End Try
                End If
                bar.Value = Math.Max(bar.Minimum, Math.Min(bar.Maximum, value))
            ElseIf TypeOf item Is BarEditItem AndAlso Not TypeOf item Is BarStaticItem AndAlso TypeOf view Is ToolStripStatusLabel Then
                view.Text = Convert.ToString(DirectCast(item, BarEditItem).EditValue)
            Else
                view.Text = item.Caption
            End If
        End Sub
    End Class

End Namespace
