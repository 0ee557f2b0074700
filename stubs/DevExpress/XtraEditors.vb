' Stand-in for DevExpress.XtraEditors (XtraUserControl, PanelControl, XtraScrollableControl, LabelControl, BaseEdit, TextEdit, MemoEdit, DateEdit, CheckEdit) and DevExpress.XtraEditors.Repository (RepositoryItem, RepositoryItemProgressBar), written from the project's callers, built on Windows Forms.
Imports System.ComponentModel
Imports DevExpress.Utils

Namespace DevExpress.XtraEditors.Repository

    ''' <summary>The settings of an editor. Setting ReadOnly raises Changed so the editor applies it.</summary>
    Public Class RepositoryItem
        Inherits InitializableComponent

        Private m_ReadOnly As Boolean
        Public Property Name As String = ""
        Public Event Changed As EventHandler

        Public Property [ReadOnly] As Boolean
            Get
                Return m_ReadOnly
            End Get
            Set(value As Boolean)
                If value = m_ReadOnly Then Return
                m_ReadOnly = value
                RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property
    End Class

    ''' <summary>Settings of a progress bar shown by a BarEditItem: the range of its EditValue.</summary>
    Public Class RepositoryItemProgressBar
        Inherits RepositoryItem
        Public Property Minimum As Integer = 0
        Public Property Maximum As Integer = 100
    End Class

End Namespace

Namespace DevExpress.XtraEditors

    Public Class XtraUserControl
        Inherits UserControl
    End Class

    Public Class PanelControl
        Inherits Panel
        Implements ISupportInitialize
        Public Sub New()
            BorderStyle = BorderStyle.FixedSingle
        End Sub
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class XtraScrollableControl
        Inherits Panel
        Public Sub New()
            AutoScroll = True
        End Sub
    End Class

    Public Enum LabelAutoSizeMode
        [Default] = 0
        None = 1
    End Enum

    ''' <summary>A Label whose Appearance (font size delta, colour, alignment) applies when its Use* option is set.</summary>
    Public Class LabelControl
        Inherits Label
        Private m_AutoSizeMode As LabelAutoSizeMode = LabelAutoSizeMode.Default
        Private m_BaseFont As Font
        Private m_BaseForeColor As Color
        Public ReadOnly Property Appearance As New AppearanceObject

        Public Sub New()
            AutoSize = True
            AddHandler Appearance.Changed, Sub() ApplyAppearance()
        End Sub

        Public Shadows Property AutoSizeMode As LabelAutoSizeMode
            Get
                Return m_AutoSizeMode
            End Get
            Set(value As LabelAutoSizeMode)
                m_AutoSizeMode = value
                AutoSize = (value <> LabelAutoSizeMode.None)
            End Set
        End Property

        Private Sub ApplyAppearance()
            If m_BaseFont Is Nothing Then m_BaseFont = Font : m_BaseForeColor = ForeColor
            Font = If(Appearance.Options.UseFont OrElse Appearance.Font IsNot Nothing, Appearance.GetFont(m_BaseFont), m_BaseFont)
            ForeColor = If(Appearance.Options.UseForeColor AndAlso Not Appearance.ForeColor.IsEmpty, Appearance.ForeColor, m_BaseForeColor)
            TextAlign = If(Appearance.Options.UseTextOptions, Appearance.GetAlignment(ContentAlignment.TopLeft), ContentAlignment.TopLeft)
        End Sub
    End Class

    ''' <summary>
    ''' An editor: a Control hosting one Windows Forms control. EditValue holds the value and raises
    ''' EditValueChanged whenever it changes (from code or from the user), so a Binding on
    ''' "EditValue" works both ways. Nothing and DBNull show empty.
    ''' </summary>
    <DefaultBindingProperty("EditValue")>
    Public MustInherit Class BaseEdit
        Inherits Control

        Private m_EditValue As Object
        Private m_Showing As Boolean
        Protected ReadOnly InnerControl As Control
        Public ReadOnly Property Properties As New Repository.RepositoryItem
        Public Event EditValueChanged As EventHandler

        Protected Sub New(inner As Control)
            InnerControl = inner
            SetStyle(ControlStyles.Selectable, False)
            TabStop = False
            inner.Dock = DockStyle.Fill
            Controls.Add(inner)
            AddHandler Properties.Changed, Sub() ApplyReadOnly(Properties.ReadOnly)
            AddHandler inner.KeyDown, Sub(s, e) OnKeyDown(e)
            AddHandler inner.KeyPress, Sub(s, e) OnKeyPress(e)
        End Sub

        Protected Overrides ReadOnly Property DefaultSize As Size
            Get
                Return New Size(100, 20)
            End Get
        End Property

        <Bindable(True)>
        Public Property EditValue As Object
            Get
                Return m_EditValue
            End Get
            Set(value As Object)
                If Object.Equals(value, m_EditValue) Then Return
                m_EditValue = value
                m_Showing = True
                Try
                    ShowValue(value)
                Finally
                    m_Showing = False
                End Try
                RaiseEvent EditValueChanged(Me, EventArgs.Empty)
            End Set
        End Property

        ''' <summary>Called by subclasses when the user changed the inner control.</summary>
        Protected Sub SetValueFromInner(value As Object)
            If m_Showing OrElse Object.Equals(value, m_EditValue) Then Return
            m_EditValue = value
            RaiseEvent EditValueChanged(Me, EventArgs.Empty)
        End Sub

        Protected Shared Function IsEmpty(value As Object) As Boolean
            Return value Is Nothing OrElse TypeOf value Is DBNull
        End Function

        Protected MustOverride Sub ShowValue(value As Object)

        Protected Overridable Sub ApplyReadOnly(value As Boolean)
            DirectCast(InnerControl, TextBox).ReadOnly = value
        End Sub

        Public Overrides Property Text As String
            Get
                Return InnerControl.Text
            End Get
            Set(value As String)
                InnerControl.Text = value
            End Set
        End Property

        Protected Overrides Sub OnGotFocus(e As EventArgs)
            MyBase.OnGotFocus(e)
            InnerControl.Focus()
        End Sub

        Protected Overrides Sub OnEnabledChanged(e As EventArgs)
            MyBase.OnEnabledChanged(e)
            InnerControl.Enabled = Enabled
        End Sub
    End Class

    ''' <summary>
    ''' The editors' text box. Mono's makes its window as soon as it turns visible, even with no window
    ''' around it; this one waits until its parent has one, so an editor built on a worker thread (the
    ''' integrator loads books so) gets its window on the thread that shows it.
    ''' </summary>
    Public Class EditBox
        Inherits TextBox
        Protected Overrides Sub OnVisibleChanged(e As EventArgs)
            If IsHandleCreated OrElse (Parent IsNot Nothing AndAlso Parent.IsHandleCreated) Then MyBase.OnVisibleChanged(e)
        End Sub
    End Class

    ''' <summary>A single-line text editor. EditValue is the text (Nothing when empty).</summary>
    Public Class TextEdit
        Inherits BaseEdit

        Public Sub New()
            Me.New(New EditBox())
        End Sub

        Protected Sub New(box As TextBox)
            MyBase.New(box)
            AddHandler box.TextChanged, Sub() SetValueFromInner(If(box.Text.Length = 0, Nothing, box.Text))
        End Sub

        Protected Overrides Sub ShowValue(value As Object)
            InnerControl.Text = If(IsEmpty(value), "", Convert.ToString(value))
        End Sub
    End Class

    ''' <summary>A multi-line text editor.</summary>
    Public Class MemoEdit
        Inherits TextEdit
        Public Sub New()
            MyBase.New(New EditBox With {.Multiline = True, .AcceptsReturn = True, .ScrollBars = ScrollBars.Vertical})
            Size = New Size(100, 60)
        End Sub
    End Class

    ''' <summary>
    ''' A date editor: a text box that accepts a date when the user leaves it (or presses Enter).
    ''' EditValue is a Date, or Nothing when the box is empty; text that is not a date is undone.
    ''' </summary>
    Public Class DateEdit
        Inherits BaseEdit

        Public Sub New()
            MyBase.New(New EditBox())
            AddHandler InnerControl.Validated, Sub() Commit()
            AddHandler InnerControl.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then Commit()
        End Sub

        Private Sub Commit()
            Dim text As String = InnerControl.Text.Trim()
            Dim d As Date
            If text.Length = 0 Then
                SetValueFromInner(Nothing)
            ElseIf Date.TryParse(text, d) Then
                SetValueFromInner(d)
                ShowValue(d)
            Else
                ShowValue(EditValue)
            End If
        End Sub

        Protected Overrides Sub ShowValue(value As Object)
            Dim d As Date
            If IsEmpty(value) Then
                InnerControl.Text = ""
            ElseIf TypeOf value Is Date Then
                InnerControl.Text = CDate(value).ToShortDateString()
            ElseIf Date.TryParse(Convert.ToString(value), d) Then
                InnerControl.Text = d.ToShortDateString()
            Else
                InnerControl.Text = Convert.ToString(value)
            End If
        End Sub
    End Class

    ''' <summary>A check box editor. EditValue is a Boolean; Nothing and DBNull show unchecked.</summary>
    Public Class CheckEdit
        Inherits BaseEdit

        Public Sub New()
            MyBase.New(New CheckBox())
            AddHandler CheckBox.CheckedChanged, Sub() SetValueFromInner(CheckBox.Checked)
            EditValue = False
        End Sub

        Private ReadOnly Property CheckBox As CheckBox
            Get
                Return DirectCast(InnerControl, CheckBox)
            End Get
        End Property

        Protected Overrides Sub ShowValue(value As Object)
            Dim b As Boolean = False
            If Not IsEmpty(value) Then
                Try
                    b = Convert.ToBoolean(value)
                Catch ex As FormatException
                    b = False
                End Try
            End If
            CheckBox.Checked = b
        End Sub

        Protected Overrides Sub ApplyReadOnly(value As Boolean)
            CheckBox.AutoCheck = Not value
        End Sub
    End Class

End Namespace
