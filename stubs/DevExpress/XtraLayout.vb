' Stand-in for DevExpress.XtraLayout (LayoutControl, BaseLayoutItem, LayoutGroup, LayoutControlGroup, TabbedControlGroup, LayoutControlItem, SimpleLabelItem, SplitterItem, TextAlignModeItem) and DevExpress.XtraLayout.Utils (Padding), written from the project's callers, built on Windows Forms.
Imports System.ComponentModel
Imports System.Collections.ObjectModel

Namespace DevExpress.XtraLayout.Utils
    ''' <summary>Space around an item or inside a group, in pixels.</summary>
    Public Structure Padding
        ''' <summary>
        ''' Left, Right, Top and Bottom are Friend here, so code outside this assembly cannot read
        ''' them, unlike the DevExpress Padding, which exposes them publicly.
        ''' </summary>
        Friend ReadOnly Left, Right, Top, Bottom As Integer
        Public Sub New(all As Integer)
            Me.New(all, all, all, all)
        End Sub
        Public Sub New(left As Integer, right As Integer, top As Integer, bottom As Integer)
            Me.Left = left : Me.Right = right : Me.Top = top : Me.Bottom = bottom
        End Sub
        Friend ReadOnly Property Width As Integer
            Get
                Return Left + Right
            End Get
        End Property
        Friend ReadOnly Property Height As Integer
            Get
                Return Top + Bottom
            End Get
        End Property
        ''' <summary>The rectangle r with this space taken off its sides.</summary>
        Friend Function Shrink(r As Rectangle) As Rectangle
            Return New Rectangle(r.X + Left, r.Y + Top, Math.Max(0, r.Width - Width), Math.Max(0, r.Height - Height))
        End Function
    End Structure
End Namespace

Namespace DevExpress.XtraLayout

    Public Enum TextAlignModeItem
        ''' <summary>
        ''' Only CustomSize is defined in this stub; the DevExpress enum also has other members,
        ''' such as UseParentOptions and AutoSize.
        ''' </summary>
        CustomSize = 3
    End Enum

    Public Class OptionsView
        Public Property UseDefaultDragAndDropRendering As Boolean = True
    End Class

    ''' <summary>
    ''' In this stub only tab pages show this tooltip, as the text from PlainText; DevExpress also
    ''' shows an item's tooltip when the pointer rests on that item.
    ''' </summary>
    Public Class OptionsToolTip
        ''' <summary>
        ''' Nothing in this stub reads AllowHtmlString: PlainText always drops the tags, whereas
        ''' DevExpress renders the HTML formatting when this is enabled.
        ''' </summary>
        Public Property AllowHtmlString As DevExpress.Utils.DefaultBoolean
        Public Property ToolTipTitle As String = ""
        Public Property ToolTip As String = ""

        ''' <summary>Title and text as plain text (html line breaks become new lines, tags are dropped).</summary>
        Friend Function PlainText() As String
            Dim body As String = System.Text.RegularExpressions.Regex.Replace(If(ToolTip, "").Replace("<br>", vbLf), "<[^>]*>", "")
            Return String.Join(vbLf, New String() {ToolTipTitle, body}.Where(Function(s) Not String.IsNullOrEmpty(s)))
        End Function
    End Class

    ''' <summary>A list of layout items with lookup by name.</summary>
    Public Class LayoutItemCollection
        Inherits ReadOnlyCollection(Of BaseLayoutItem)
        Friend Sub New(items As IList(Of BaseLayoutItem))
            MyBase.New(items)
        End Sub
        Public Function FindByName(name As String) As BaseLayoutItem
            Return Me.FirstOrDefault(Function(i) String.Equals(i.Name, name, StringComparison.Ordinal))
        End Function
    End Class

    ''' <summary>
    ''' Something a LayoutControl lays out. Items with a Location (or X/Y) are placed at it inside
    ''' their group, pushed right or down only so as not to overlap; the others are stacked.
    ''' </summary>
    Public MustInherit Class BaseLayoutItem
        Implements ISupportInitialize

        Private m_Name As String = ""
        Private m_Text As String = ""
        Private m_TextVisible As Boolean = True
        Private m_Location As Point
        Private m_Padding As Utils.Padding
        Private m_Size As Size
        Friend HasLocation As Boolean
        Friend Container As BaseLayoutItem        ' the LayoutGroup or TabbedControlGroup holding this item
        Friend Bounds As Rectangle                ' last place given by the layout, in its container's coordinates
        Public Property CustomizationFormText As String = ""
        Public ReadOnly Property OptionsToolTip As New OptionsToolTip

        Protected Sub New(defaultPadding As Integer)
            m_Padding = New Utils.Padding(defaultPadding)
        End Sub

        Public Property Name As String
            Get
                Return m_Name
            End Get
            Set(value As String)
                m_Name = If(value, "")
            End Set
        End Property

        Public Property Text As String
            Get
                Return m_Text
            End Get
            Set(value As String)
                m_Text = If(value, "") : Changed()
            End Set
        End Property

        Public Property TextVisible As Boolean
            Get
                Return m_TextVisible
            End Get
            Set(value As Boolean)
                m_TextVisible = value : Changed()
            End Set
        End Property

        Public Property Location As Point
            Get
                Return m_Location
            End Get
            Set(value As Point)
                m_Location = value : HasLocation = True : Changed()
            End Set
        End Property

        Public Property X As Integer
            Get
                Return m_Location.X
            End Get
            Set(value As Integer)
                Location = New Point(value, m_Location.Y)
            End Set
        End Property

        Public Property Y As Integer
            Get
                Return m_Location.Y
            End Get
            Set(value As Integer)
                Location = New Point(m_Location.X, value)
            End Set
        End Property

        ''' <summary>
        ''' The value set here is only returned until the first layout gives the item Bounds, and
        ''' the layout never reads it: sizes come from PreferredSize. In DevExpress, setting Size
        ''' resizes the item.
        ''' </summary>
        Public Property Size As Size
            Get
                Return If(Bounds.IsEmpty, m_Size, Bounds.Size)
            End Get
            Set(value As Size)
                m_Size = value
            End Set
        End Property

        Public Property Padding As Utils.Padding
            Get
                Return m_Padding
            End Get
            Set(value As Utils.Padding)
                m_Padding = value : Changed()
            End Set
        End Property

        Public ReadOnly Property IsGroup As Boolean
            Get
                Return TypeOf Me Is LayoutGroup
            End Get
        End Property

        Public Overridable ReadOnly Property Owner As LayoutControl
            Get
                Return If(Container Is Nothing, Nothing, Container.Owner)
            End Get
        End Property

        ''' <summary>Re-lays out the control showing this item.</summary>
        Protected Sub Changed()
            Dim o As LayoutControl = Owner
            If o IsNot Nothing Then o.RequestLayout()
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            Changed()
        End Sub

        ' ---- layout ----
        Friend Overridable ReadOnly Property Stretchable As Boolean
            Get
                Return False
            End Get
        End Property
        Friend MustOverride Function PreferredSize(width As Integer, captionWidth As Integer) As Size
        Friend MustOverride Sub Place(host As Control, box As Rectangle, captionWidth As Integer, used As HashSet(Of Control))
        Friend Overridable Sub CollectItems(list As List(Of BaseLayoutItem))
            list.Add(Me)
        End Sub
        Friend Overridable Function CaptionWidth() As Integer
            Return 0
        End Function
        ''' <summary>The box less this item's Padding.</summary>
        Protected Function Inner(box As Rectangle) As Rectangle
            Return Padding.Shrink(box)
        End Function
        Friend Shared Sub HostControl(c As Control, parent As Control, bounds As Rectangle, used As HashSet(Of Control))
            If c.Parent IsNot parent Then
                If c.Parent IsNot Nothing Then c.Parent.Controls.Remove(c)
                parent.Controls.Add(c)
            End If
            If c.Dock <> DockStyle.None Then c.Dock = DockStyle.None
            c.Bounds = bounds
            used.Add(c)
        End Sub
    End Class

    ''' <summary>An item with a text styled by AppearanceItemCaption.</summary>
    Public MustInherit Class CaptionItem
        Inherits BaseLayoutItem
        Protected m_Caption As Label
        Public ReadOnly Property AppearanceItemCaption As New DevExpress.Utils.AppearanceObject

        Protected Sub New()
            MyBase.New(2)
            AddHandler AppearanceItemCaption.Changed, Sub() Changed()
        End Sub

        Protected Function CaptionFont() As Font
            Return AppearanceItemCaption.GetFont(If(Owner IsNot Nothing, Owner.Font, Control.DefaultFont))
        End Function

        ''' <summary>Shows text in the caption label, styled, at bounds.</summary>
        Protected Sub ShowCaption(text As String, host As Control, bounds As Rectangle, used As HashSet(Of Control))
            If m_Caption Is Nothing Then m_Caption = New Label With {.AutoSize = False, .AutoEllipsis = True}
            m_Caption.Text = text
            m_Caption.Font = CaptionFont()
            m_Caption.ForeColor = If(AppearanceItemCaption.ForeColor.IsEmpty, SystemColors.ControlText, AppearanceItemCaption.ForeColor)
            m_Caption.TextAlign = AppearanceItemCaption.GetAlignment(ContentAlignment.MiddleLeft)
            HostControl(m_Caption, host, bounds, used)
        End Sub
    End Class

    ''' <summary>An item showing a control, with a caption label on its left.</summary>
    Public Class LayoutControlItem
        Inherits CaptionItem
        Private m_Control As Control

        Public Property Control As Control
            Get
                Return m_Control
            End Get
            Set(value As Control)
                m_Control = value : Changed()
            End Set
        End Property

        Private ReadOnly Property ShowsCaption As Boolean
            Get
                Return TextVisible AndAlso Text <> ""
            End Get
        End Property

        Friend Overrides Function CaptionWidth() As Integer
            If Not ShowsCaption Then Return 0
            Return TextRenderer.MeasureText(Text, CaptionFont()).Width + 6
        End Function

        Friend Overrides ReadOnly Property Stretchable As Boolean
            Get
                Return Not HasLocation AndAlso m_Control IsNot Nothing
            End Get
        End Property

        Friend Overrides Function PreferredSize(width As Integer, captionWidth As Integer) As Size
            Dim cw As Integer = If(captionWidth > 0, captionWidth, Me.CaptionWidth())
            Dim cs As Size = If(m_Control Is Nothing, New Size(0, 20), m_Control.Size)
            Dim minSize As Size = If(m_Control Is Nothing, Size.Empty, m_Control.MinimumSize)
            Dim h As Integer = Math.Max(If(ShowsCaption, 20, 0), If(Stretchable, Math.Max(minSize.Height, 60), cs.Height))
            Dim w As Integer = If(Stretchable, Math.Max(minSize.Width, 20), Math.Max(cs.Width, minSize.Width))
            Return New Size(cw + w + Padding.Width, h + Padding.Height)
        End Function

        Friend Overrides Sub Place(host As Control, box As Rectangle, captionWidth As Integer, used As HashSet(Of Control))
            Bounds = box
            Dim cw As Integer = If(captionWidth > 0, captionWidth, Me.CaptionWidth())
            Dim inner As Rectangle = Me.Inner(box)
            If ShowsCaption Then
                Dim ch As Integer = If(m_Control Is Nothing, inner.Height, Math.Min(inner.Height, Math.Max(20, Math.Min(m_Control.Height, 24))))
                ShowCaption(Text, host, New Rectangle(inner.X, inner.Y, Math.Max(0, Math.Min(cw - 4, inner.Width)), ch), used)
            End If
            If m_Control IsNot Nothing Then
                Dim w As Integer = Math.Max(0, inner.Width - If(ShowsCaption, cw, 0))
                If HasLocation AndAlso m_Control.Width > 0 Then w = Math.Min(w, Math.Max(m_Control.Width, m_Control.MinimumSize.Width))
                HostControl(m_Control, host, New Rectangle(inner.Right - Math.Max(0, inner.Width - If(ShowsCaption, cw, 0)), inner.Y, w, inner.Height), used)
            End If
        End Sub
    End Class

    ''' <summary>A text shown at its place in the group.</summary>
    Public Class SimpleLabelItem
        Inherits CaptionItem
        ''' <summary>
        ''' Stored only: PreferredSize always sizes the item to its measured text, whereas in
        ''' DevExpress CustomSize keeps the item at the size it was given.
        ''' </summary>
        Public Property TextAlignMode As TextAlignModeItem

        Friend Overrides Function PreferredSize(width As Integer, captionWidth As Integer) As Size
            Dim s As Size = TextRenderer.MeasureText(If(TextVisible, Text, ""), CaptionFont())
            Return New Size(s.Width + 4 + Padding.Width, Math.Max(20, s.Height) + Padding.Height)
        End Function

        Friend Overrides Sub Place(host As Control, box As Rectangle, captionWidth As Integer, used As HashSet(Of Control))
            Bounds = box
            ShowCaption(If(TextVisible, Text, ""), host, Inner(box), used)
        End Sub
    End Class

    ''' <summary>A horizontal bar between stacked items; dragging it gives more or less height to the item above.</summary>
    Public Class SplitterItem
        Inherits BaseLayoutItem
        ''' <summary>
        ''' The bar is always horizontal and changes only the height of the stacked item above it,
        ''' once the mouse is released. A DevExpress SplitterItem lies either way, depending on
        ''' where it sits, and resizes the items on both of its sides.
        ''' </summary>
        Private m_Bar As Control
        Private m_DragStart As Integer
        Friend Offset As Integer

        Public Sub New()
            MyBase.New(0)
        End Sub

        Friend Overrides Function PreferredSize(width As Integer, captionWidth As Integer) As Size
            Return New Size(0, 6)
        End Function

        Friend Overrides Sub Place(host As Control, box As Rectangle, captionWidth As Integer, used As HashSet(Of Control))
            Bounds = box
            If m_Bar Is Nothing Then
                m_Bar = New Panel With {.Cursor = Cursors.HSplit, .BackColor = SystemColors.ControlDark}
                AddHandler m_Bar.MouseDown, Sub(s, e) m_DragStart = Control.MousePosition.Y
                AddHandler m_Bar.MouseUp, Sub(s, e)
                                              Offset += Control.MousePosition.Y - m_DragStart
                                              Changed()
                                          End Sub
            End If
            HostControl(m_Bar, host, New Rectangle(box.X, box.Y + 1, box.Width, Math.Max(1, box.Height - 2)), used)
        End Sub
    End Class

    ''' <summary>
    ''' A group of items. Its items with a place go where they ask (not overlapping), the others are
    ''' stacked below them at full width; stretchable items (controls without a place) share the
    ''' spare height. Shown is raised the first time the group appears on screen.
    ''' </summary>
    Public Class LayoutGroup
        Inherits BaseLayoutItem

        Private Const Gap As Integer = 4
        Private ReadOnly m_Items As New List(Of BaseLayoutItem)
        Private m_GroupBordersVisible As Boolean = True
        Private m_Frame As GroupFrame
        Friend WasShown As Boolean
        ''' <summary>
        ''' Stored only: this stub always applies the group's Padding, whether or not borders show,
        ''' while in DevExpress this setting decides whether indents apply to a group without
        ''' borders.
        ''' </summary>
        Public Property EnableIndentsWithoutBorders As DevExpress.Utils.DefaultBoolean
        Public Property AllowCustomizeChildren As Boolean = True
        Public Event Shown As EventHandler

        Public Sub New()
            MyBase.New(5)
        End Sub

        Public Property GroupBordersVisible As Boolean
            Get
                Return m_GroupBordersVisible
            End Get
            Set(value As Boolean)
                m_GroupBordersVisible = value : Changed()
            End Set
        End Property

        ''' <summary>The items directly in this group.</summary>
        Public ReadOnly Property Items As LayoutItemCollection
            Get
                Return New LayoutItemCollection(m_Items.ToList())
            End Get
        End Property

        Public ReadOnly Property IsInTabbedGroup As Boolean
            Get
                Return TypeOf Container Is TabbedControlGroup
            End Get
        End Property

        Public ReadOnly Property ParentTabbedGroup As TabbedControlGroup
            Get
                Return TryCast(Container, TabbedControlGroup)
            End Get
        End Property

        Friend Sub RaiseShown()
            RaiseEvent Shown(Me, EventArgs.Empty)
        End Sub

        Public Function AddItem(item As BaseLayoutItem) As BaseLayoutItem
            If item Is Nothing Then Return Nothing
            Detach(item)
            item.Container = Me
            m_Items.Add(item)
            Changed()
            Return item
        End Function

        Public Sub AddRange(items As BaseLayoutItem())
            For Each i As BaseLayoutItem In items
                AddItem(i)
            Next
        End Sub

        Public Function AddGroup(group As LayoutGroup) As LayoutGroup
            AddItem(group)
            Return group
        End Function

        Public Function AddGroup(text As String) As LayoutControlGroup
            Return DirectCast(AddGroup(New LayoutControlGroup With {.Text = text, .Name = text}), LayoutControlGroup)
        End Function

        Public Function AddTabbedGroup(tabbed As TabbedControlGroup) As TabbedControlGroup
            AddItem(tabbed)
            Return tabbed
        End Function

        ''' <summary>Takes the item out of this group (Nothing happens when it is not here).</summary>
        Public Function Remove(item As BaseLayoutItem) As Boolean
            If Not m_Items.Remove(item) Then Return False
            item.Container = Nothing
            Changed()
            Return True
        End Function

        Public Sub Clear()
            For Each i As BaseLayoutItem In m_Items
                i.Container = Nothing
            Next
            m_Items.Clear()
            Changed()
        End Sub

        ''' <summary>Takes an item out of the group or tabbed group that holds it.</summary>
        Friend Shared Sub Detach(item As BaseLayoutItem)
            Dim g = TryCast(item.Container, LayoutGroup)
            If g IsNot Nothing Then g.Remove(item)
            Dim t = TryCast(item.Container, TabbedControlGroup)
            If t IsNot Nothing Then t.RemoveTabPage(item)
        End Sub

        Friend Overrides Sub CollectItems(list As List(Of BaseLayoutItem))
            list.Add(Me)
            For Each i As BaseLayoutItem In m_Items
                i.CollectItems(list)
            Next
        End Sub

        Friend Overrides ReadOnly Property Stretchable As Boolean
            Get
                Return m_Items.Any(Function(i) i.Stretchable)
            End Get
        End Property

        ' ---- frame ----
        Private ReadOnly Property HasFrame As Boolean
            Get
                Return m_GroupBordersVisible AndAlso Not IsInTabbedGroup AndAlso Not TypeOf Container Is LayoutControl.RootHolder
            End Get
        End Property

        Private Function FrameInsets() As Windows.Forms.Padding
            If Not HasFrame Then Return Windows.Forms.Padding.Empty
            Return New Windows.Forms.Padding(2, If(TextVisible AndAlso Text <> "", 20, 4), 2, 2)
        End Function

        Friend Overrides Function PreferredSize(width As Integer, captionWidth As Integer) As Size
            Dim ins = FrameInsets()
            Dim content = ContentSize(width - ins.Horizontal - Padding.Width)
            Return New Size(content.Width + ins.Horizontal + Padding.Width, content.Height + ins.Vertical + Padding.Height)
        End Function

        Friend Overrides Sub Place(host As Control, box As Rectangle, captionWidth As Integer, used As HashSet(Of Control))
            Bounds = box
            If HasFrame Then
                If m_Frame Is Nothing Then m_Frame = New GroupFrame()
                m_Frame.Text = If(TextVisible, Text, "")
                HostControl(m_Frame, host, box, used)
                Dim ins = FrameInsets()
                ArrangeContent(m_Frame, New Rectangle(ins.Left + Padding.Left, ins.Top + Padding.Top,
                                                      Math.Max(0, box.Width - ins.Horizontal - Padding.Width), Math.Max(0, box.Height - ins.Vertical - Padding.Height)), used)
            Else
                ArrangeContent(host, Inner(box), used)
            End If
        End Sub

        ' ---- content ----
        Private Function PlacedItems() As List(Of BaseLayoutItem)
            Return m_Items.Where(Function(i) i.HasLocation).OrderBy(Function(i) i.Y).ThenBy(Function(i) i.X).ToList()
        End Function

        ''' <summary>Caption width per column: placed items that share an X align their editors.</summary>
        Private Function ColumnCaptions(items As List(Of BaseLayoutItem)) As Dictionary(Of Integer, Integer)
            Dim d As New Dictionary(Of Integer, Integer)
            For Each i In items
                Dim w As Integer = i.CaptionWidth()
                Dim old As Integer
                d.TryGetValue(i.X, old)
                d(i.X) = Math.Max(old, w)
            Next
            Return d
        End Function

        ''' <summary>Where the placed items go: at their place, pushed right (same line) or down so none overlap.</summary>
        Private Function PlacedRects(items As List(Of BaseLayoutItem), captions As Dictionary(Of Integer, Integer)) As List(Of Rectangle)
            Dim rects As New List(Of Rectangle)
            For Each i In items
                Dim r As New Rectangle(Math.Max(0, i.X), Math.Max(0, i.Y), 0, 0)
                r.Size = i.PreferredSize(0, captions(i.X))
                Dim guard As Integer = 0
                Do
                    Dim hit = rects.Where(Function(p) p.IntersectsWith(r)).Cast(Of Rectangle?)().FirstOrDefault()
                    If Not hit.HasValue OrElse guard > 500 Then Exit Do
                    If r.Y <= hit.Value.Y Then r.X = hit.Value.Right + Gap Else r.Y = hit.Value.Bottom
                    guard += 1
                Loop
                rects.Add(r)
            Next
            Return rects
        End Function

        Friend Function ContentSize(width As Integer) As Size
            Dim placed = PlacedItems()
            Dim rects = PlacedRects(placed, ColumnCaptions(placed))
            Dim w As Integer = If(rects.Count > 0, rects.Max(Function(r) r.Right), 0)
            Dim h As Integer = If(rects.Count > 0, rects.Max(Function(r) r.Bottom), 0)
            For Each i In m_Items.Where(Function(x) Not x.HasLocation)
                Dim s = i.PreferredSize(Math.Max(w, width), 0)
                w = Math.Max(w, s.Width)
                h += s.Height + ExtraFor(i)
            Next
            Return New Size(w, h)
        End Function

        ''' <summary>Height a splitter below the item has added to it.</summary>
        Private Function ExtraFor(item As BaseLayoutItem) As Integer
            Dim stacked = m_Items.Where(Function(x) Not x.HasLocation).ToList()
            Dim k As Integer = stacked.IndexOf(item)
            If k < 0 OrElse k + 1 >= stacked.Count Then Return 0
            Dim s = TryCast(stacked(k + 1), SplitterItem)
            Return If(s Is Nothing, 0, s.Offset)
        End Function

        Friend Sub ArrangeContent(host As Control, area As Rectangle, used As HashSet(Of Control))
            Dim placed = PlacedItems()
            Dim captions = ColumnCaptions(placed)
            Dim rects = PlacedRects(placed, captions)
            For k As Integer = 0 To placed.Count - 1
                Dim r = rects(k)
                r.Offset(area.Location)
                placed(k).Place(host, r, captions(placed(k).X), used)
            Next
            Dim top As Integer = area.Y + If(rects.Count > 0, rects.Max(Function(r) r.Bottom), 0)
            Dim width As Integer = Math.Max(area.Width, If(rects.Count > 0, rects.Max(Function(r) r.Right), 0))
            Dim stacked = m_Items.Where(Function(x) Not x.HasLocation).ToList()
            Dim heights = stacked.Select(Function(i) Math.Max(6, i.PreferredSize(width, 0).Height + ExtraFor(i))).ToList()
            Dim spare As Integer = area.Bottom - top - heights.Sum()
            Dim stretch = Enumerable.Range(0, stacked.Count).Where(Function(k) stacked(k).Stretchable).ToList()
            If spare > 0 AndAlso stretch.Count > 0 Then
                For n As Integer = 0 To stretch.Count - 1
                    heights(stretch(n)) += spare \ stretch.Count + If(n = stretch.Count - 1, spare Mod stretch.Count, 0)
                Next
            End If
            For k As Integer = 0 To stacked.Count - 1
                stacked(k).Place(host, New Rectangle(area.X, top, width, heights(k)), 0, used)
                top += heights(k)
            Next
        End Sub

        ''' <summary>Collects the groups now on screen (a tabbed group only shows its selected page).</summary>
        Friend Sub CollectShownGroups(list As List(Of LayoutGroup))
            list.Add(Me)
            For Each i In m_Items
                Dim g = TryCast(i, LayoutGroup)
                If g IsNot Nothing Then g.CollectShownGroups(list)
                Dim t = TryCast(i, TabbedControlGroup)
                If t IsNot Nothing AndAlso t.SelectedTabPage IsNot Nothing Then t.SelectedTabPage.CollectShownGroups(list)
            Next
        End Sub

        ''' <summary>A frame with the group's caption.</summary>
        Private Class GroupFrame
            Inherits DevExpress.Utils.CaptionPanel
            Private m_Bold As Font
            Protected Overrides Sub OnPaint(e As PaintEventArgs)
                MyBase.OnPaint(e)
                Dim top As Integer = If(Text <> "", 18, 0)
                If Text <> "" Then
                    Using b As New SolidBrush(SystemColors.ControlLight)
                        e.Graphics.FillRectangle(b, 0, 0, Width - 1, top)
                    End Using
                    If m_Bold Is Nothing Then m_Bold = New Font(Font, FontStyle.Bold)
                    TextRenderer.DrawText(e.Graphics, Text, m_Bold, New Rectangle(6, 0, Width - 8, top), ForeColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.Left Or TextFormatFlags.EndEllipsis)
                End If
                e.Graphics.DrawRectangle(SystemPens.ControlDark, 0, 0, Width - 1, Height - 1)
            End Sub
        End Class
    End Class

    Public Class LayoutControlGroup
        Inherits LayoutGroup
    End Class

    ''' <summary>Groups shown as tabs, one tab per page group; only the selected page shows.</summary>
    Public Class TabbedControlGroup
        Inherits BaseLayoutItem

        Private ReadOnly m_Pages As New List(Of LayoutControlGroup)
        Private m_SelectedIndex As Integer = -1
        Private m_Tabs As TabControl
        Private ReadOnly m_TabPages As New Dictionary(Of LayoutControlGroup, TabPage)
        Private m_Syncing As Boolean

        Public Sub New()
            MyBase.New(2)
        End Sub

        Public ReadOnly Property TabPages As ReadOnlyCollection(Of LayoutControlGroup)
            Get
                Return m_Pages.ToList().AsReadOnly()
            End Get
        End Property

        Public Function AddTabPage(page As LayoutGroup) As LayoutControlGroup
            Return InsertTabPage(m_Pages.Count, page)
        End Function

        Public Function InsertTabPage(index As Integer, page As LayoutGroup) As LayoutControlGroup
            Dim p As LayoutControlGroup = DirectCast(page, LayoutControlGroup)
            Dim selected As LayoutControlGroup = SelectedTabPage
            LayoutGroup.Detach(p)
            p.Container = Me
            m_Pages.Insert(Math.Max(0, Math.Min(index, m_Pages.Count)), p)
            m_SelectedIndex = If(selected Is Nothing, 0, m_Pages.IndexOf(selected))
            Changed()
            Return p
        End Function

        Public Function RemoveTabPage(page As BaseLayoutItem) As Boolean
            Dim p = TryCast(page, LayoutControlGroup)
            If p Is Nothing Then Return False
            Dim selected As LayoutControlGroup = SelectedTabPage
            If Not m_Pages.Remove(p) Then Return False
            p.Container = Nothing
            m_SelectedIndex = If(m_Pages.Count = 0, -1, If(selected Is p, Math.Min(m_SelectedIndex, m_Pages.Count - 1), m_Pages.IndexOf(selected)))
            Changed()
            Return True
        End Function

        Public Function Contains(item As BaseLayoutItem) As Boolean
            Return TypeOf item Is LayoutControlGroup AndAlso m_Pages.Contains(DirectCast(item, LayoutControlGroup))
        End Function

        Public Property SelectedTabPageIndex As Integer
            Get
                Return m_SelectedIndex
            End Get
            Set(value As Integer)
                If value < -1 OrElse value >= m_Pages.Count Then Return
                m_SelectedIndex = value
                If m_Tabs IsNot Nothing AndAlso Not m_Syncing AndAlso value >= 0 AndAlso value < m_Tabs.TabPages.Count Then m_Tabs.SelectedIndex = value
                Changed()
            End Set
        End Property

        Public Property SelectedTabPage As LayoutControlGroup
            Get
                Return If(m_SelectedIndex >= 0 AndAlso m_SelectedIndex < m_Pages.Count, m_Pages(m_SelectedIndex), Nothing)
            End Get
            Set(value As LayoutControlGroup)
                Dim i As Integer = m_Pages.IndexOf(value)
                If i >= 0 Then SelectedTabPageIndex = i
            End Set
        End Property

        Friend Overrides Sub CollectItems(list As List(Of BaseLayoutItem))
            list.Add(Me)
            For Each p In m_Pages
                p.CollectItems(list)
            Next
        End Sub

        Friend Overrides ReadOnly Property Stretchable As Boolean
            Get
                Return m_Pages.Any(Function(p) p.Stretchable)
            End Get
        End Property

        Private Function EnsureTabs() As TabControl
            If m_Tabs Is Nothing Then
                m_Tabs = New TabControl With {.ShowToolTips = True}
                AddHandler m_Tabs.SelectedIndexChanged, AddressOf TabSelected
            End If
            Return m_Tabs
        End Function

        Private Sub TabSelected(sender As Object, e As EventArgs)
            If m_Syncing Then Return
            m_SelectedIndex = m_Tabs.SelectedIndex
            Dim o = Owner
            If o IsNot Nothing Then o.CheckShown()
        End Sub

        Private Function HeaderHeight(width As Integer) As Integer
            Dim tc = EnsureTabs()
            If tc.Width <> width OrElse tc.Height < 100 Then tc.Size = New Size(Math.Max(50, width), Math.Max(100, tc.Height))
            Dim h As Integer = tc.Height - tc.DisplayRectangle.Height
            Return If(h > 0 AndAlso h < 60, h, 26)
        End Function

        Friend Overrides Function PreferredSize(width As Integer, captionWidth As Integer) As Size
            Dim inner As Integer = Math.Max(0, width - Padding.Width - 8)
            Dim w As Integer = 0, h As Integer = 0
            For Each p In m_Pages
                Dim s = p.ContentSize(inner - p.Padding.Width)
                w = Math.Max(w, s.Width + p.Padding.Width)
                h = Math.Max(h, s.Height + p.Padding.Height)
            Next
            Return New Size(w + 8 + Padding.Width, h + HeaderHeight(width - Padding.Width) + 6 + Padding.Height)
        End Function

        Friend Overrides Sub Place(host As Control, box As Rectangle, captionWidth As Integer, used As HashSet(Of Control))
            Bounds = box
            Dim tc = EnsureTabs()
            HostControl(tc, host, Inner(box), used)
            m_Syncing = True
            Try
                ' Same tab pages, in the same order, as the page groups.
                Dim wanted As New List(Of TabPage)
                For Each p In m_Pages
                    Dim tp As TabPage = Nothing
                    If Not m_TabPages.TryGetValue(p, tp) Then
                        tp = New TabPage With {.AutoScroll = True}
                        m_TabPages(p) = tp
                    End If
                    tp.Text = p.Text
                    tp.Name = p.Name
                    tp.ToolTipText = p.OptionsToolTip.PlainText()
                    wanted.Add(tp)
                Next
                For Each gone In m_TabPages.Keys.Where(Function(k) Not m_Pages.Contains(k)).ToList()
                    m_TabPages(gone).Dispose()
                    m_TabPages.Remove(gone)
                Next
                For i As Integer = 0 To wanted.Count - 1
                    If i < tc.TabPages.Count AndAlso tc.TabPages(i) Is wanted(i) Then Continue For
                    If tc.TabPages.Contains(wanted(i)) Then tc.TabPages.Remove(wanted(i))
                    tc.TabPages.Insert(i, wanted(i))
                Next
                While tc.TabPages.Count > wanted.Count
                    tc.TabPages.RemoveAt(tc.TabPages.Count - 1)
                End While
                If m_SelectedIndex < 0 AndAlso m_Pages.Count > 0 Then m_SelectedIndex = 0
                If m_SelectedIndex >= 0 AndAlso m_SelectedIndex < tc.TabPages.Count AndAlso tc.SelectedIndex <> m_SelectedIndex Then tc.SelectedIndex = m_SelectedIndex
            Finally
                m_Syncing = False
            End Try
            Dim area As Size = tc.DisplayRectangle.Size
            If area.Height <= 0 OrElse area.Height >= tc.Height OrElse area.Width <= 0 Then area = New Size(Math.Max(0, tc.Width - 8), Math.Max(0, tc.Height - 30))
            For Each p In m_Pages
                Dim tp = m_TabPages(p)
                used.Add(tp)
                p.Bounds = New Rectangle(Point.Empty, area)
                Dim content = p.ContentSize(area.Width - p.Padding.Width)
                tp.AutoScrollMinSize = New Size(content.Width + p.Padding.Width, content.Height + p.Padding.Height)
                Dim origin = tp.AutoScrollPosition
                p.ArrangeContent(tp, New Rectangle(origin.X + p.Padding.Left, origin.Y + p.Padding.Top,
                                                   Math.Max(content.Width, area.Width - p.Padding.Width), Math.Max(content.Height, area.Height - p.Padding.Height)), used)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Lays out its Root group's items over its own area and shows their controls. Any change of
    ''' the items lays it out again (held back between BeginUpdate and EndUpdate). Controls added
    ''' straight to its Controls are left where they are.
    ''' </summary>
    Public Class LayoutControl
        Inherits Panel
        Implements ISupportInitialize

        ''' <summary>Marks the root group's container, so Owner finds the control.</summary>
        Friend Class RootHolder
            Inherits BaseLayoutItem
            Private ReadOnly m_Control As LayoutControl
            Friend Sub New(c As LayoutControl)
                MyBase.New(0)
                m_Control = c
            End Sub
            Public Overrides ReadOnly Property Owner As LayoutControl
                Get
                    Return m_Control
                End Get
            End Property
            Friend Overrides Function PreferredSize(width As Integer, captionWidth As Integer) As Size
                Return Size.Empty
            End Function
            Friend Overrides Sub Place(host As Control, box As Rectangle, captionWidth As Integer, used As HashSet(Of Control))
            End Sub
        End Class

        Private ReadOnly m_Holder As RootHolder
        Private m_Root As LayoutControlGroup
        Private m_UpdateCount As Integer
        Private m_Arranging As Boolean
        Private m_Used As New HashSet(Of Control)
        Public ReadOnly Property OptionsView As New OptionsView

        Public Sub New()
            m_Holder = New RootHolder(Me)
            AutoScroll = True
            DoubleBuffered = True
            Root = New LayoutControlGroup With {.Name = "Root", .GroupBordersVisible = False, .TextVisible = False}
        End Sub

        Public Property Root As LayoutControlGroup
            Get
                Return m_Root
            End Get
            Set(value As LayoutControlGroup)
                If value Is m_Root OrElse value Is Nothing Then Return
                If m_Root IsNot Nothing Then m_Root.Container = Nothing
                LayoutGroup.Detach(value)
                value.Container = m_Holder
                m_Root = value
                RequestLayout()
            End Set
        End Property

        ''' <summary>Every item of the layout: the root group and all items, groups and pages under it.</summary>
        Public ReadOnly Property Items As LayoutItemCollection
            Get
                Dim list As New List(Of BaseLayoutItem)
                m_Root.CollectItems(list)
                Return New LayoutItemCollection(list)
            End Get
        End Property

        Public Function AddTabbedGroup() As TabbedControlGroup
            Return m_Root.AddTabbedGroup(New TabbedControlGroup())
        End Function

        Public Function AddTabbedGroup(tabbed As TabbedControlGroup) As TabbedControlGroup
            Return m_Root.AddTabbedGroup(tabbed)
        End Function

        ''' <summary>Takes an item out of the layout, wherever it is (the root group stays).</summary>
        Public Sub Remove(item As BaseLayoutItem)
            If item Is Nothing OrElse item Is m_Root Then Return
            LayoutGroup.Detach(item)
        End Sub

        Public Sub BeginUpdate()
            m_UpdateCount += 1
        End Sub

        Public Sub EndUpdate()
            If m_UpdateCount > 0 Then m_UpdateCount -= 1
            If m_UpdateCount = 0 Then RequestLayout()
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            BeginUpdate()
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            EndUpdate()
        End Sub

        Friend Sub RequestLayout()
            If m_UpdateCount = 0 Then Arrange()
        End Sub

        Protected Overrides Sub OnLayout(levent As LayoutEventArgs)
            MyBase.OnLayout(levent)
            If m_UpdateCount = 0 AndAlso Not m_Arranging Then Arrange()
        End Sub

        Protected Overrides Sub OnVisibleChanged(e As EventArgs)
            MyBase.OnVisibleChanged(e)
            CheckShown()
        End Sub

        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            CheckShown()
        End Sub

        ''' <summary>Places every item's controls; controls of items no longer in the layout go away.</summary>
        Private Sub Arrange()
            If m_Arranging OrElse m_Root Is Nothing OrElse IsDisposed Then Return
            m_Arranging = True
            SuspendLayout()
            Try
                Dim used As New HashSet(Of Control)
                Dim client As Size = ClientSize
                Dim pref As Size = m_Root.PreferredSize(client.Width, 0)
                AutoScrollMinSize = New Size(If(pref.Width > client.Width, pref.Width, 0), If(pref.Height > client.Height, pref.Height, 0))
                client = ClientSize
                Dim origin As Point = AutoScrollPosition
                m_Root.Place(Me, New Rectangle(origin.X, origin.Y, Math.Max(client.Width, pref.Width), Math.Max(client.Height, pref.Height)), 0, used)
                For Each c In m_Used.Where(Function(x) Not used.Contains(x)).ToList()
                    If c.Parent IsNot Nothing AndAlso Not TypeOf c Is TabPage Then c.Parent.Controls.Remove(c)
                Next
                m_Used = used
            Finally
                ResumeLayout(False)
                m_Arranging = False
            End Try
            Invalidate(True)
            CheckShown()
        End Sub

        ''' <summary>Raises Shown (once, after the layout is done) for each group newly on screen.</summary>
        Friend Sub CheckShown()
            If m_Root Is Nothing OrElse Not IsHandleCreated OrElse Not Visible OrElse m_UpdateCount > 0 Then Return
            Dim groups As New List(Of LayoutGroup)
            m_Root.CollectShownGroups(groups)
            For Each g In groups.Where(Function(x) Not x.WasShown)
                g.WasShown = True
                BeginInvoke(New Action(Sub() g.RaiseShown()))
            Next
        End Sub
    End Class

End Namespace
