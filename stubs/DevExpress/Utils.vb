' Stand-in for DevExpress.Utils (DefaultBoolean, HorzAlignment, AppearanceObject, ImageCollection, ImageCollectionStreamer, SuperToolTip and its items; also two small bases the stand-in shares), written from the project's callers, built on Windows Forms.
Imports System.ComponentModel

Namespace DevExpress.Utils

    Public Enum DefaultBoolean
        [True] = 0
        [False] = 1
    End Enum

    Public Enum HorzAlignment
        [Default] = 0
        Center = 2
        Far = 3
    End Enum

    ''' <summary>Which appearance settings apply. Setting one raises the owner's Changed.</summary>
    Public Class AppearanceOptions
        Private ReadOnly m_Owner As AppearanceObject
        Private m_UseFont, m_UseForeColor, m_UseTextOptions As Boolean
        Friend Sub New(owner As AppearanceObject)
            m_Owner = owner
        End Sub
        Public Property UseFont As Boolean
            Get
                Return m_UseFont
            End Get
            Set(value As Boolean)
                m_UseFont = value : m_Owner.OnChanged()
            End Set
        End Property
        Public Property UseForeColor As Boolean
            Get
                Return m_UseForeColor
            End Get
            Set(value As Boolean)
                m_UseForeColor = value : m_Owner.OnChanged()
            End Set
        End Property
        Public Property UseTextOptions As Boolean
            Get
                Return m_UseTextOptions
            End Get
            Set(value As Boolean)
                m_UseTextOptions = value : m_Owner.OnChanged()
            End Set
        End Property
    End Class

    Public Class TextOptions
        Private ReadOnly m_Owner As AppearanceObject
        Private m_HAlignment As HorzAlignment = HorzAlignment.Default
        Friend Sub New(owner As AppearanceObject)
            m_Owner = owner
        End Sub
        Public Property HAlignment As HorzAlignment
            Get
                Return m_HAlignment
            End Get
            Set(value As HorzAlignment)
                m_HAlignment = value : m_Owner.OnChanged()
            End Set
        End Property
    End Class

    ''' <summary>Font, colour and alignment of a piece of text; raises Changed on every change.</summary>
    Public Class AppearanceObject
        Private m_Font As Font
        Private m_ForeColor As Color = Color.Empty
        Private m_FontSizeDelta As Integer
        Public ReadOnly Property Options As AppearanceOptions
        Public ReadOnly Property TextOptions As TextOptions
        Public Event Changed As EventHandler

        Public Sub New()
            Options = New AppearanceOptions(Me)
            TextOptions = New TextOptions(Me)
        End Sub

        Public Property Font As Font
            Get
                Return m_Font
            End Get
            Set(value As Font)
                m_Font = value : OnChanged()
            End Set
        End Property
        Public Property ForeColor As Color
            Get
                Return m_ForeColor
            End Get
            Set(value As Color)
                m_ForeColor = value : OnChanged()
            End Set
        End Property
        Public Property FontSizeDelta As Integer
            Get
                Return m_FontSizeDelta
            End Get
            Set(value As Integer)
                m_FontSizeDelta = value : OnChanged()
            End Set
        End Property

        Friend Sub OnChanged()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        ''' <summary>The font to draw with: own Font (or the given one) grown by FontSizeDelta.</summary>
        Friend Function GetFont(defaultFont As Font) As Font
            Dim f As Font = If(m_Font, defaultFont)
            If m_FontSizeDelta = 0 OrElse f Is Nothing Then Return f
            Return New Font(f.FontFamily, Math.Max(1.0F, f.Size + m_FontSizeDelta), f.Style)
        End Function

        Friend Function GetAlignment(defaultAlign As ContentAlignment) As ContentAlignment
            Select Case TextOptions.HAlignment
                Case HorzAlignment.Center : Return ContentAlignment.MiddleCenter
                Case HorzAlignment.Far : Return ContentAlignment.MiddleRight
            End Select
            Return defaultAlign
        End Function
    End Class

    ''' <summary>The serialized image stream of an ImageCollection. The stand-in holds no images in it.</summary>
    <Serializable>
    Public Class ImageCollectionStreamer
    End Class

    ''' <summary>A component whose BeginInit and EndInit do nothing.</summary>
    Public MustInherit Class InitializableComponent
        Inherits Component
        Implements ISupportInitialize
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>A panel that repaints when its text changes (subclasses draw the text as a caption).</summary>
    Public Class CaptionPanel
        Inherits Panel
        Public Sub New()
            DoubleBuffered = True
        End Sub
        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            Invalidate()
        End Sub
    End Class

    Public Class ImageCollection
        Inherits InitializableComponent
        Public ReadOnly Property Images As ImageCollectionImages
        Public Property ImageStream As ImageCollectionStreamer
        Public Property ImageSize As New Size(16, 16)

        Public Sub New(container As IContainer)
            Images = New ImageCollectionImages(Me)
            If container IsNot Nothing Then container.Add(Me)
        End Sub
    End Class

    Public Class ImageCollectionImages
        Inherits System.Collections.ObjectModel.Collection(Of Image)
        Private ReadOnly m_Owner As ImageCollection

        Friend Sub New(owner As ImageCollection)
            m_Owner = owner
        End Sub

        ''' <summary>Names the image at index (its Tag); pads the list with blank images when it is shorter.</summary>
        Public Sub SetKeyName(index As Integer, key As String)
            While Count <= index
                Add(New Bitmap(Math.Max(1, m_Owner.ImageSize.Width), Math.Max(1, m_Owner.ImageSize.Height)))
            End While
            Me(index).Tag = key
        End Sub
    End Class

    Public Class ToolTipItem
        Public Property Text As String = ""
        Public Property LeftIndent As Integer
        Public Overrides Function ToString() As String
            Return New String(" "c, Math.Max(0, LeftIndent \ 3)) & Text
        End Function
    End Class

    Public Class ToolTipTitleItem
        Inherits ToolTipItem
    End Class

    Public Class ToolTipSeparatorItem
        Public Overrides Function ToString() As String
            Return "────────"
        End Function
    End Class

    ''' <summary>A tooltip made of titles, texts and separators; shown as one line of text per item.</summary>
    Public Class SuperToolTip
        Public ReadOnly Property Items As New List(Of Object)

        Public Overrides Function ToString() As String
            Return String.Join(Environment.NewLine, Items.Select(Function(i) i.ToString()))
        End Function
    End Class

End Namespace
