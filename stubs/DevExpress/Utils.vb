' Stand-in for DevExpress.Utils (DefaultBoolean, HorzAlignment, AppearanceObject, ImageCollection, ImageCollectionStreamer, SuperToolTip and its items), written from the project's callers, built on Windows Forms.
Imports System.ComponentModel

Namespace DevExpress.Utils

    Public Enum DefaultBoolean
        [True] = 0
        [False] = 1
        [Default] = 2
    End Enum

    Public Enum HorzAlignment
        [Default] = 0
        Near = 1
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
                Case HorzAlignment.Near : Return ContentAlignment.MiddleLeft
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

    ''' <summary>A list of images addressed by index or key, with blank images as placeholders.</summary>
    Public Class ImageCollection
        Inherits Component
        Implements ISupportInitialize

        Private m_ImageSize As New Size(16, 16)
        Public ReadOnly Property Images As ImageCollectionImages
        Public Property ImageStream As ImageCollectionStreamer

        Public Sub New()
            Images = New ImageCollectionImages(Me)
        End Sub

        Public Sub New(container As IContainer)
            Me.New()
            If container IsNot Nothing Then container.Add(Me)
        End Sub

        Public Property ImageSize As Size
            Get
                Return m_ImageSize
            End Get
            Set(value As Size)
                m_ImageSize = value
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class ImageCollectionImages
        Inherits System.Collections.ObjectModel.Collection(Of Image)
        Private ReadOnly m_Owner As ImageCollection
        Private ReadOnly m_Keys As New List(Of String)

        Friend Sub New(owner As ImageCollection)
            m_Owner = owner
        End Sub

        ''' <summary>Names the image at index; pads the list with blank images when it is shorter.</summary>
        Public Sub SetKeyName(index As Integer, key As String)
            While Count <= index
                Add(New Bitmap(Math.Max(1, m_Owner.ImageSize.Width), Math.Max(1, m_Owner.ImageSize.Height)))
            End While
            While m_Keys.Count <= index
                m_Keys.Add("")
            End While
            m_Keys(index) = key
        End Sub

        Public ReadOnly Property Keys As IList(Of String)
            Get
                Return m_Keys.AsReadOnly()
            End Get
        End Property

        Default Public Overloads ReadOnly Property Item(key As String) As Image
            Get
                Dim i As Integer = m_Keys.IndexOf(key)
                Return If(i >= 0 AndAlso i < Count, MyBase.Item(i), Nothing)
            End Get
        End Property
    End Class

    Public MustInherit Class BaseToolTipItem
        ''' <summary>The plain text this item contributes to the tooltip.</summary>
        Friend MustOverride Function PlainText() As String
    End Class

    Public Class ToolTipItem
        Inherits BaseToolTipItem
        Public Property Text As String = ""
        Public Property LeftIndent As Integer
        Friend Overrides Function PlainText() As String
            Return New String(" "c, Math.Max(0, LeftIndent \ 3)) & Text
        End Function
    End Class

    Public Class ToolTipTitleItem
        Inherits ToolTipItem
    End Class

    Public Class ToolTipSeparatorItem
        Inherits BaseToolTipItem
        Friend Overrides Function PlainText() As String
            Return "────────"
        End Function
    End Class

    ''' <summary>A tooltip made of titles, texts and separators; shown as plain lines of text.</summary>
    Public Class SuperToolTip
        Public ReadOnly Property Items As New List(Of BaseToolTipItem)

        Public Overrides Function ToString() As String
            Return String.Join(Environment.NewLine, Items.Select(Function(i) i.PlainText()))
        End Function
    End Class

End Namespace
