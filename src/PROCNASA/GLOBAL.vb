Namespace Global.LORVAVEX.PROCNASA

    ''' <summary>Permission numbers. Admin_CatalogosGenerales and DocumentosLibro are the ones the capture reads.</summary>
    Public Enum EnumPermisos
        Admin_CatalogosGenerales = 0
        DocumentosLibro = 8
    End Enum

    ''' <summary>The signed-in user's state. The host sets gUsuario; sign-in itself is not part of this library.</summary>
    Public Module [GLOBAL]
        Public gUsuario As New CLS_Usuario
    End Module

    Public Class CLS_Usuario
        Public Property ID As Integer
        Public Property Login As String = ""
        Public Property Iniciales As String = ""
        Public Property Permisos As New CLS_PERMISOS
    End Class

    ''' <summary>Permissions indexed by number (or EnumPermisos). A permission never set is False.</summary>
    Public Class CLS_PERMISOS
        Private ReadOnly m_Values As New Dictionary(Of Integer, Boolean)

        Default Public Property Item(index As Integer) As Boolean
            Get
                Dim v As Boolean = False
                m_Values.TryGetValue(index, v)
                Return v
            End Get
            Set(value As Boolean)
                m_Values(index) = value
            End Set
        End Property
    End Class

End Namespace

Namespace Global.LORVAVEX.PROCNASA.EventArguments

    Public Class CLS_MessageEventArgs
        Inherits EventArgs

        Public Property Message As String

        Public Sub New(message As String)
            Me.Message = If(message, "")
        End Sub
    End Class

End Namespace
