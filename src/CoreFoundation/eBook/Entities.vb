Imports LORVAVEX.PROCNASA.DataAccess

Namespace Global.LORVAVEX.MINETRA.CoreFoundation.eBook

    ''' <summary>Tolerant readers of DataRow values (missing column or DBNull give the default).</summary>
    Friend Module DbRow
        ''' <summary>
        ''' Nothing for an empty table, else the first row only; the ToInfo readers take Nothing as
        ''' "not found" and ignore any further matching rows.
        ''' </summary>
        Friend Function FirstRow(dt As DataTable) As DataRow
            Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0))
        End Function

        ''' <summary>
        ''' The guards run before any conversion, so a Nothing row, an unknown column or DBNull all
        ''' give "", never Nothing; anything else goes through SqlHelper.ConvertValue to String.
        ''' </summary>
        Friend Function RStr(r As DataRow, col As String) As String
            If r Is Nothing OrElse Not r.Table.Columns.Contains(col) OrElse IsDBNull(r(col)) Then Return ""
            Return CStr(SqlHelper.ConvertValue(r(col), GetType(String)))
        End Function

        ''' <summary>
        ''' Only a Nothing row or an unknown column returns early; DBNull is tested on the value
        ''' ConvertValue returns, and then gives 0. For example, a row from a table with no NUM_DOC
        ''' column gives 0, which the ToInfo readers store as the Id.
        ''' </summary>
        Friend Function RInt(r As DataRow, col As String) As Integer
            If r Is Nothing OrElse Not r.Table.Columns.Contains(col) Then Return 0
            Dim v = SqlHelper.ConvertValue(r(col), GetType(Int32))
            Return If(IsDBNull(v), 0, CInt(v))
        End Function

        ''' <summary>
        ''' Same pattern as RInt with False as the default: a missing column or a converted DBNull
        ''' both read as False, so neither can be told apart from a stored false.
        ''' </summary>
        Friend Function RBool(r As DataRow, col As String) As Boolean
            If r Is Nothing OrElse Not r.Table.Columns.Contains(col) Then Return False
            Dim v = SqlHelper.ConvertValue(r(col), GetType(Boolean))
            Return If(IsDBNull(v), False, CBool(v))
        End Function
    End Module

End Namespace

Namespace Global.LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

    ''' <summary>A row of the books registry (table eBooks). Strings are never Nothing.</summary>
    Public Class CLS_BookInfo
        Public Property Id As Integer
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property TemplateId As Integer
        Public Property HeaderTableName As String = ""
        Public Property DetailTableName As String = ""
        Public Property Report1 As String = ""
        Public Property Report2 As String = ""
        Public Property OptionalProcess As String = ""
        Public Property OptionalParameters As String = ""
        Public Property TaskList1 As Integer
        Public Property TaskList2 As Integer
        Public Property isMonthlyBook As Boolean

        ''' <summary>
        ''' Description wins whenever it is not exactly "": Description "" with Name "Ventas" gives
        ''' "Ventas", but a Description of a single space is returned as it is.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return If(Description <> "", Description, Name)
        End Function
    End Class

End Namespace

Namespace Global.LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks

    ''' <summary>A header page of a template (internal table eBookTemplatePages, key NUM_DOC).</summary>
    Public Class CLS_TemplateHeaderPageInfo
        Public Property Id As Integer
        Public Property TemplateId As Integer
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property Order As Integer
    End Class

    ''' <summary>A label or grid added to a template page (internal book CONTROLES_COMPLEMENTARIOS).</summary>
    Public Class CLS_ComplementaryTemplateControlInfo
        ''' <summary>
        ''' The explicit values let an integer be cast straight to this type: 0 is Label, 1 is
        ''' DataGridView, and any other integer yields an unnamed value rather than an error.
        ''' </summary>
        Public Enum eTemplateComplementaryControlTypes
            Label = 0
            DataGridView = 1
        End Enum

        Public Property Id As Integer
        Public Property TemplateId As Integer
        Public Property Name As String = ""
        Public Property Caption As String = ""
        Public Property ControlType As eTemplateComplementaryControlTypes
        Public Property PageIndex As Integer
        Public Property CoordX As Integer
        Public Property CoordY As Integer
        Public Property Width As Integer
        Public Property Height As Integer
        ''' <summary>For a grid: the SQL whose rows it shows.</summary>
        Public Property Query As String = ""
    End Class

    ''' <summary>A special event of a book (internal table eBookSpecialEvents, key NUM_DOC).</summary>
    Public Class BookSpecialEventInfo
        ''' <summary>
        ''' The values are not contiguous (1 to 3, then 19), so a cast from any integer from 4 to 18
        ''' gives an unnamed value.
        ''' </summary>
        Public Enum eEventType
            eb_SelectionChanged = 1
            eb_AfterDocumentIsSaved = 2
            eb_OnBeforeNewDocumentsActivated = 3
            evento19_BeforeSavingDocument = 19
        End Enum

        Public Property Id As Integer
        Public Property BookId As Integer
        Public Property EventTypeId As eEventType
        ''' <summary>"Namespace.Type.Method" of the handler that xBook.BookEventHandlers runs.</summary>
        Public Property xBookDelegateName As String = ""
        Public Property InParameters As String = ""
        Public Property OutParameters As String = ""
    End Class

End Namespace
