''' <summary>A detail field ("D") of a template: a grid column that carries the field's definition.</summary>
Public Class CLS_TextBoxColumn
    Inherits DataGridViewTextBoxColumn

    Public Property ID As Integer
    Public Property Descripcion As String = ""
    ''' <summary>
    ''' The yes/no settings are strings: Obligatorio, Duplicado, Multiple and Relacional start as
    ''' "0", and Oculto, SoloLectura and FuncionAutomatica start as "No". Nothing in this class
    ''' reads them or applies them to the column.
    ''' </summary>
    Public Property Obligatorio As String = "0"
    Public Property Configuracion As Integer
    Public Property Campo_Padre As String = ""
    Public Property Campo_Filtro As String = ""
    Public Property Tabla_BNG As Integer
    Public Property Nombre_Campo_BNG As String = ""
    Public Property Es_Campo_Llave_BNG As String = ""
    Public Property ID_Plantilla As Integer
    Public Property TipoCampo As String = ""
    Public Property Oculto As String = "No"
    Public Property Password As String = ""
    Public Property TablaPassword As Integer
    ''' <summary>
    ''' Longitud starts at 50 when the definition gives no length.
    ''' </summary>
    Public Property Longitud As Integer = 50
    Public Property Validacion As String = ""
    Public Property TabIndex As Integer
    Public Property ID_Datos As Integer
    Public Property NombreColumna As String = ""
    Public Property WebService As String = ""
    Public Property Duplicado As String = "0"
    Public Property Multiple As String = "0"
    Public Property Formula As String = ""
    Public Property Letra As String = ""
    Public Property OrdenCalculo As Integer
    Public Property SoloLectura As String = "No"
    Public Property Relacional As String = "0"
    ''' <summary>
    ''' Nombre has no initial value, so it starts as Nothing, unlike the other string properties,
    ''' which start empty.
    ''' </summary>
    Public Property Nombre As String
    Public Property Documentacion As String = ""
    Public Property idMaximo As Integer
    Public Property ValidacionEspecial As String = ""
    Public Property FuncionEspecial As String = ""
    Public Property FuncionAutomatica As String = "No"
    Public Property LinkaVista As Integer
    Public Property HourType As Boolean

End Class
