Imports LORVAVEX.MINETRA.WinForms.Forms
''' <summary>
''' A list entry describing one field. Its properties mirror CLS_Controles and CLS_TextBoxColumn and
''' are copied by the two setPropertiesAs methods. Text is set only in addItem.
''' </summary>
Public Class CLS_ListViewItem
    Inherits ListViewItem

#Region "Private_Attributes"
    ''' <summary>
    ''' Assigned only in addItem, where it receives the view that the item is appended to. Before
    ''' that call it is Nothing.
    ''' </summary>
    Private lstView_ As ListView
    ''' <summary>
    ''' Integer fields such as this one start at 0. They keep that value until a setter or a
    ''' setPropertiesAs method assigns them.
    ''' </summary>
    Private id_ As Integer
    Private descripcion_ As String = ""
    ''' <summary>
    ''' Holds a flag as text. The constructor sets it to "0", and the copy methods overwrite it with
    ''' the source's string unchanged, so other spellings are stored as they are.
    ''' </summary>
    Private obligatorio_ As String = ""
    Private configuracion_ As Integer
    Private campoPadre_ As String = ""
    Private campoFiltro_ As String = ""
    Private tablaBinding_ As Integer
    Private nomCampBNG_ As String = ""
    Private campoLlave_ As String = ""
    Private IDplantilla_ As Integer
    ''' <summary>
    ''' Starts as "" so that addItem can trim it on a fresh item. An empty type matches no case and
    ''' gives image 4.
    ''' </summary>
    Private TipoCampo_ As String = ""
    ''' <summary>
    ''' Starts as "", so an item that never went through a setPropertiesAs method shows an empty
    ''' second column after addItem.
    ''' </summary>
    Private TipoSec_ As String = ""
    Private Oculto_ As String = ""
    ''' <summary>
    ''' Boolean default False. Of the two copy methods, only the one taking a CLS_Controles assigns
    ''' it.
    ''' </summary>
    Private _multilinea As Boolean
    Private Password_ As String = ""
    Private TablaPassword_ As Integer
    Private Longitud_ As Integer
    Private Validacion_ As String = ""
    Private TabIndex_ As Integer
    Private ID_Datos_ As Integer
    Private NomCol_ As String = ""
    ''' <summary>
    ''' Like Duplicado_, Multiple_, Formula_, EsCampoBase_, Rel_Def and the other uninitialized
    ''' strings below except Nombre_Campo, this gets a value in the constructor, so it is not
    ''' Nothing once New returns.
    ''' </summary>
    Private WebService_ As String
    Private Duplicado_ As String
    Private Multiple_ As String
    Private Formula_ As String
    ''' <summary>
    ''' Starts as "" and is replaced only when a copy method or the Letra setter assigns it.
    ''' </summary>
    Private Letra_ As String = ""
    Private OrdenCalculo_ As Integer
    Private SoloLectura_ As String = ""
    Private EsCampoBase_ As String
    ''' <summary>
    ''' Holds a width as plain data. The constructor default is 112, and both copy methods replace
    ''' it with the source's Width.
    ''' </summary>
    Private Width_ As Integer
    Private Rel_Def As String
    ''' <summary>
    ''' Nombre_Campo is the only string field still Nothing after construction.
    ''' </summary>
    Private Nombre_Campo As String
    Private Documentacion_ As String
    Private idMaximo_ As Integer
    Private ValidacionEspecial_ As String
    Private FuncionEspecial_ As String
    Private FuncionAutomatica_ As String
    Private linkaVista_ As Integer
    ''' <summary>
    ''' Starts as False, and both setPropertiesAs methods overwrite it from their source.
    ''' </summary>
    Private m_HourType As Boolean = False
    Private FieldIsEmail_ As Integer = 0
    ''' <summary>
    ''' Not set in the constructor, so it stays 0 until LinkToBook is assigned directly.
    ''' </summary>
    Private m_LinkToBook As Integer
#End Region

#Region "Public_Properties"
    ''' <summary>
    ''' Each property in this region is a plain get and set over its backing field with no checks,
    ''' so any value is stored and returned unchanged, including Nothing for the string ones.
    ''' </summary>
    Public Property ID() As Integer
        Get
            Return id_
        End Get
        Set(ByVal value As Integer)
            id_ = value
        End Set
    End Property

    Public Property Descripcion() As String
        Get
            Return descripcion_
        End Get
        Set(ByVal value As String)
            descripcion_ = value
        End Set
    End Property

    Public Property Obligatorio() As String
        Get
            Return obligatorio_
        End Get
        Set(ByVal value As String)
            obligatorio_ = value
        End Set
    End Property

    Public Property Configuracion() As Integer
        Get
            Return configuracion_
        End Get
        Set(ByVal value As Integer)
            configuracion_ = value
        End Set
    End Property

    Public Property Campo_Padre() As String
        Get
            Return campoPadre_
        End Get
        Set(ByVal value As String)
            campoPadre_ = value
        End Set
    End Property

    Public Property Campo_Filtro() As String
        Get
            Return campoFiltro_
        End Get
        Set(ByVal value As String)
            campoFiltro_ = value
        End Set
    End Property

    Public Property Tabla_BNG() As Integer
        Get
            Return tablaBinding_
        End Get
        Set(ByVal value As Integer)
            tablaBinding_ = value
        End Set
    End Property

    Public Property Nombre_Campo_BNG() As String
        Get
            Return nomCampBNG_
        End Get
        Set(ByVal value As String)
            nomCampBNG_ = value
        End Set
    End Property

    Public Property Es_Campo_Llave_BNG() As String
        Get
            Return campoLlave_
        End Get
        Set(ByVal value As String)
            campoLlave_ = value
        End Set
    End Property

    Public Property ID_Plantilla() As Integer
        Get
            Return IDplantilla_
        End Get
        Set(ByVal value As Integer)
            IDplantilla_ = value
        End Set
    End Property

    ''' <summary>
    ''' Read by addItem to choose the image. Its value at the moment addItem runs decides the icon,
    ''' and changing it later does not update ImageIndex.
    ''' </summary>
    Public Property TipoCampo() As String
        Get
            Return TipoCampo_
        End Get
        Set(ByVal value As String)
            TipoCampo_ = value
        End Set
    End Property

    ''' <summary>
    ''' Written into the item's second column by addItem. Setting it afterwards does not change the
    ''' subitem already added.
    ''' </summary>
    Public Property TipoSec() As String
        Get
            Return TipoSec_
        End Get
        Set(ByVal value As String)
            TipoSec_ = value
        End Set
    End Property
    Public Property Oculto() As String
        Get
            Return Oculto_
        End Get
        Set(ByVal value As String)
            Oculto_ = value
        End Set
    End Property

    ''' <summary>
    ''' Stored and copied as plain text like every other string member, with no transformation in
    ''' this class.
    ''' </summary>
    Public Property Password() As String
        Get
            Return Password_
        End Get
        Set(ByVal value As String)
            Password_ = value
        End Set
    End Property
    Public Property TablaPassword() As Integer
        Get
            Return TablaPassword_
        End Get
        Set(ByVal value As Integer)
            TablaPassword_ = value
        End Set
    End Property
    Public Property Longitud() As Integer
        Get
            Return Longitud_
        End Get
        Set(ByVal value As Integer)
            Longitud_ = value
        End Set
    End Property

    Public Property Validacion() As String
        Get
            Return Validacion_
        End Get
        Set(ByVal value As String)
            Validacion_ = value
        End Set
    End Property

    ''' <summary>
    ''' Purely a stored value copied from the source. Nothing in this class uses it to order items
    ''' in the view.
    ''' </summary>
    Public Property TabIndex() As Integer
        Get
            Return TabIndex_
        End Get
        Set(ByVal value As Integer)
            TabIndex_ = value
        End Set
    End Property

    Public Property ID_Datos() As Integer
        Get
            Return ID_Datos_
        End Get
        Set(ByVal value As Integer)
            ID_Datos_ = value
        End Set
    End Property

    Public Property NombreColumna() As String
        Get
            Return NomCol_
        End Get
        Set(ByVal value As String)
            NomCol_ = value
        End Set
    End Property

    Public Property WebService() As String
        Get
            Return WebService_
        End Get
        Set(ByVal value As String)
            WebService_ = value
        End Set
    End Property

    Public Property Duplicado() As String
        Get
            Return Duplicado_
        End Get
        Set(ByVal value As String)
            Duplicado_ = value
        End Set
    End Property

    Public Property Multiple() As String
        Get
            Return Multiple_
        End Get
        Set(ByVal value As String)
            Multiple_ = value
        End Set
    End Property

    Public Property Formula() As String
        Get
            Return Formula_
        End Get
        Set(ByVal value As String)
            Formula_ = value
        End Set
    End Property

    Public Property Letra() As String
        Get
            Return Letra_
        End Get
        Set(ByVal value As String)
            Letra_ = value
        End Set
    End Property

    Public Property OrdenCalculo() As Integer
        Get
            Return OrdenCalculo_
        End Get
        Set(ByVal value As Integer)
            OrdenCalculo_ = value
        End Set
    End Property
    ''' <summary>
    ''' Purely a stored value. Nothing in this class applies it to the view or its columns.
    ''' </summary>
    Public Property Width() As Integer
        Get
            Return Width_
        End Get
        Set(ByVal value As Integer)
            Width_ = value
        End Set
    End Property
    Public Property SoloLectura() As String
        Get
            Return SoloLectura_
        End Get
        Set(ByVal value As String)
            SoloLectura_ = value
        End Set
    End Property
    Public Property EsCampoBase() As String
        Get
            Return EsCampoBase_
        End Get
        Set(ByVal value As String)
            EsCampoBase_ = value
        End Set
    End Property
    Public Property Relacional() As String
        Get
            Return Rel_Def
        End Get
        Set(ByVal value As String)
            Rel_Def = value
        End Set
    End Property
    ''' <summary>
    ''' Backed by Nombre_Campo, so callers reading Nombre from an item that has not been through a
    ''' setPropertiesAs method or the setter must allow for Nothing.
    ''' </summary>
    Public Property Nombre() As String
        Get
            Return Nombre_Campo
        End Get
        Set(ByVal value As String)
            Nombre_Campo = value
        End Set
    End Property

    Public Property Documentacion() As String
        Get
            Return Documentacion_
        End Get
        Set(ByVal value As String)
            Documentacion_ = value
        End Set
    End Property

    ''' <summary>
    ''' Starts at 0 and is filled by either copy method from the source's idMaximo.
    ''' </summary>
    Public Property idMaximo() As Integer
        Get
            Return idMaximo_
        End Get
        Set(ByVal value As Integer)
            idMaximo_ = value
        End Set
    End Property

    Public Property ValidacionEspecial() As String
        Get
            Return ValidacionEspecial_
        End Get
        Set(ByVal value As String)
            ValidacionEspecial_ = value
        End Set
    End Property

    Public Property FuncionEspecial() As String
        Get
            Return FuncionEspecial_
        End Get
        Set(ByVal value As String)
            FuncionEspecial_ = value
        End Set
    End Property

    Public Property FuncionAutomatica() As String
        Get
            Return FuncionAutomatica_
        End Get
        Set(ByVal value As String)
            FuncionAutomatica_ = value
        End Set
    End Property

    Public Property LinkaVista() As Integer
        Get
            Return linkaVista_
        End Get
        Set(ByVal value As Integer)
            linkaVista_ = value
        End Set
    End Property

    ''' <summary>
    ''' Keeps False from the constructor on items filled by setPropertiesAsThisColumn, because only
    ''' the control copy assigns it.
    ''' </summary>
    Public Property Multilinea As Boolean
        Get
            Return _multilinea
        End Get
        Set(ByVal value As Boolean)
            _multilinea = value
        End Set
    End Property

    ''' <summary>
    ''' Copied by both setPropertiesAs methods, unlike Multilinea, which only the control copy sets.
    ''' </summary>
    Public Property HourType() As Boolean
        Get
            Return m_HourType
        End Get
        Set(ByVal Value As Boolean)
            m_HourType = Value
        End Set
    End Property

    ''' <summary>
    ''' An integer flag that is 0 by default. Neither setPropertiesAs method assigns it.
    ''' </summary>
    Public Property FieldIsEmail As Integer
        Get
            Return FieldIsEmail_
        End Get
        Set(value As Integer)
            FieldIsEmail_ = value
        End Set
    End Property

    ''' <summary>
    ''' Neither setPropertiesAs method assigns this value.
    ''' </summary>
    Public Property LinkToBook As Integer
        Get
            Return m_LinkToBook
        End Get
        Set(value As Integer)
            m_LinkToBook = value
        End Set
    End Property

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Flags are kept as strings. Oculto, SoloLectura and FuncionAutomatica use "No", while the
    ''' other flags use "0". Longitud 50 and Width 112 are the defaults for a new field.
    ''' </summary>
    Public Sub New(ByVal esVista As Boolean)
        ' Runs after the field initializers, so these assignments are the values a new item starts
        ' with. The base ListViewItem constructor runs implicitly first, leaving Text empty until
        ' addItem.
        Obligatorio = "0"
        EsCampoBase = "0"
        Oculto = "No"
        SoloLectura = "No"
        Relacional = "0"
        Longitud = 50
        WebService = ""
        Duplicado = "0"
        Multiple = "0"
        Formula = ""
        Documentacion = ""
        ValidacionEspecial = ""
        FuncionEspecial = ""
        ' FuncionAutomatica uses "No" as its off value, while FuncionEspecial beside it starts as
        ' "".
        FuncionAutomatica = "No"
        ' Width and Longitud are the only Integer fields given non-zero starting values here.
        Width = 112
        LinkaVista = 0
        Multilinea = False
        FieldIsEmail = 0
    End Sub
#End Region

#Region "Public_Methods"
    ''' <summary>
    ''' TipoCampo and TipoSec must not be Nothing, since both are trimmed. Call this after a
    ''' setPropertiesAs method, because Text is taken from Descripcion only here.
    ''' </summary>
    Public Sub addItem(ByVal lstView As ListView)
        ' Stores the view before the item is added to it, so the reference is set even if the Add
        ' below fails.
        lstView_ = lstView

        ' The Select below assigns ImageIndex in every branch, so the final image depends only on
        ' TipoCampo. Indices 0 to 4 refer to images in the view's image list.
        ImageIndex = 0
        ' Descripcion is read at this moment. For example, after copying a source whose
        ' Descripcion is "Cliente", the first column shows "Cliente".
        Text = Me.Descripcion

        ' Matching is case-sensitive, so "texto" or "TEXTO" falls to image 4 like any unknown
        ' type.
        Select Case TipoCampo.Trim
            ' For example, TipoCampo "  Fecha " trims to "Fecha" and gives image 2, while "Clave"
            ' gives 0, the same index set before the Select.
            Case "Clave" : ImageIndex = 0
            Case "Texto" : ImageIndex = 1
            Case "Fecha" : ImageIndex = 2
            Case "Numero" : ImageIndex = 3
            Case Else : ImageIndex = 4
        End Select

        ' The item must not already belong to a ListView. TipoSec goes in as the second column,
        ' and every call appends one more subitem.
        lstView_.Items.Add(Me)
        ' Runs after the item has joined the view, so a TipoSec of " E " shows as "E". If lstView
        ' is Nothing, reading its Items throws before this line is reached.
        SubItems.Add(Me.TipoSec.Trim)
    End Sub

    ''' <summary>
    ''' Marks the item with TipoSec "E". It copies Multilinea and EsCampoBase but not NombreColumna,
    ''' LinkToBook or FieldIsEmail, which keep their current values.
    ''' </summary>
    Public Sub setPropertiesAsThisControl(ByVal Ctrl As CLS_Controles)
        ' Copies member by member through this class's setters. Values are kept exactly as on the
        ' source with no trimming or conversion, so an Oculto of "No" on the control stays "No"
        ' here.
        Campo_Filtro = Ctrl.Campo_Filtro
        Campo_Padre = Ctrl.Campo_Padre
        Configuracion = Ctrl.Configuracion
        ' A new Descripcion reaches the displayed Text only when addItem runs afterwards.
        Descripcion = Ctrl.Descripcion
        Documentacion = Ctrl.Documentacion
        Duplicado = Ctrl.Duplicado
        Es_Campo_Llave_BNG = Ctrl.Es_Campo_Llave_BNG
        EsCampoBase = Ctrl.esCampoBase
        Formula = Ctrl.Formula
        FuncionAutomatica = Ctrl.FuncionAutomatica
        FuncionEspecial = Ctrl.FuncionEspecial
        ID = Ctrl.ID
        ID_Datos = Ctrl.ID_Datos
        ID_Plantilla = Ctrl.ID_Plantilla
        idMaximo = Ctrl.idMaximo
        Letra = Ctrl.Letra
        LinkaVista = Ctrl.LinkaVista
        Longitud = Ctrl.Longitud
        Multiple = Ctrl.Multiple
        Nombre = Ctrl.Nombre
        Nombre_Campo_BNG = Ctrl.Nombre_Campo_BNG
        Obligatorio = Ctrl.Obligatorio
        Oculto = Ctrl.Oculto
        OrdenCalculo = Ctrl.OrdenCalculo
        ' Password and TablaPassword are copied as plain values, like the rest.
        Password = Ctrl.Password
        Relacional = Ctrl.Relacional
        SoloLectura = Ctrl.SoloLectura
        TabIndex = Ctrl.TabIndex
        Tabla_BNG = Ctrl.Tabla_BNG
        TablaPassword = Ctrl.TablaPassword
        ' addItem later trims this value and compares it with the four known type names, so the
        ' source's exact spelling decides the image.
        TipoCampo = Ctrl.TipoCampo
        ' Fixed rather than copied, so the list's second column shows "E" for items built from a
        ' control and "D" for items built from a column.
        TipoSec = "E"
        Validacion = Ctrl.Validacion
        ValidacionEspecial = Ctrl.ValidacionEspecial
        WebService = Ctrl.WebService
        ' Replaces the constructor default 112 with the source's width, even when that width is 0.
        Width = Ctrl.Width
        Multilinea = Ctrl.Multilinea
        HourType = Ctrl.HourType
    End Sub

    ''' <summary>
    ''' Marks the item with TipoSec "D". It copies NombreColumna but not EsCampoBase, Multilinea,
    ''' LinkToBook or FieldIsEmail, which keep their current values.
    ''' </summary>
    Public Sub setPropertiesAsThisColumn(ByVal col As eBook.CLS_TextBoxColumn)
        ' Follows the same order as setPropertiesAsThisControl. On an item fresh from New,
        ' EsCampoBase stays "0" and Multilinea stays False after this copy.
        Campo_Filtro = col.Campo_Filtro
        Campo_Padre = col.Campo_Padre
        Configuracion = col.Configuracion
        Descripcion = col.Descripcion
        Documentacion = col.Documentacion
        Duplicado = col.Duplicado
        Es_Campo_Llave_BNG = col.Es_Campo_Llave_BNG
        Formula = col.Formula
        FuncionAutomatica = col.FuncionAutomatica
        FuncionEspecial = col.FuncionEspecial
        ID = col.ID
        ID_Datos = col.ID_Datos
        ID_Plantilla = col.ID_Plantilla
        idMaximo = col.idMaximo
        Letra = col.Letra
        LinkaVista = col.LinkaVista
        Longitud = col.Longitud
        Multiple = col.Multiple
        Nombre = col.Nombre
        Nombre_Campo_BNG = col.Nombre_Campo_BNG
        ' Only this method fills NombreColumna. An item copied from a control keeps its initial ""
        ' here.
        NombreColumna = col.NombreColumna
        Obligatorio = col.Obligatorio
        Oculto = col.Oculto
        OrdenCalculo = col.OrdenCalculo
        Password = col.Password
        Relacional = col.Relacional
        SoloLectura = col.SoloLectura
        TabIndex = col.TabIndex
        Tabla_BNG = col.Tabla_BNG
        TablaPassword = col.TablaPassword
        TipoCampo = col.TipoCampo
        ' addItem shows this letter as the item's second column.
        TipoSec = "D"
        Validacion = col.Validacion
        ValidacionEspecial = col.ValidacionEspecial
        WebService = col.WebService
        Width = col.Width
        ' Each setter only stores its value and none reads another member, so the order of these
        ' assignments does not change the result.
        HourType = col.HourType
    End Sub
#End Region
End Class
