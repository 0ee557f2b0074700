Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks

Namespace Global.LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer

    ''' <summary>The books registry (table eBooks).</summary>
    Public Class CLS_Book

        ''' <summary>
        ''' Builds a CLS_BookInfo from an eBooks row, one property per column. Both GetBook
        ''' overloads use it, so a new column must be mapped here to reach either of them.
        ''' </summary>
        Friend Shared Function FromRow(r As DataRow) As CLS_BookInfo
            Return New CLS_BookInfo With {
                .Id = RInt(r, "Id"), .Name = RStr(r, "Name"), .Description = RStr(r, "Description"),
                .TemplateId = RInt(r, "TemplateId"), .HeaderTableName = RStr(r, "HeaderTableName"),
                .DetailTableName = RStr(r, "DetailTableName"), .Report1 = RStr(r, "Report1"), .Report2 = RStr(r, "Report2"),
                .OptionalProcess = RStr(r, "OptionalProcess"), .OptionalParameters = RStr(r, "OptionalParameters"),
                .TaskList1 = RInt(r, "TaskList1"), .TaskList2 = RInt(r, "TaskList2"), .isMonthlyBook = RBool(r, "isMonthlyBook")}
        End Function

        ''' <summary>The book with this id; a new CLS_BookInfo with Id 0 when there is none.</summary>
        Public Function GetBook(id As Integer) As CLS_BookInfo
            ' Unlike the name overload, this one hands FirstRow's result straight to FromRow
            ' without a Nothing check. ImportDocument relies on the Id being 0 to detect a missing
            ' book.
            Return FromRow(FirstRow(SqlHelper.ExecuteDataTable("SELECT * FROM eBooks WHERE Id = @p0", id)))
        End Function

        ''' <summary>The book with this name (case-insensitive, trimmed); Nothing when there is none.</summary>
        Public Function GetBook(name As String) As CLS_BookInfo
            ' Both sides are trimmed and upper-cased in SQL, so " libro " matches a stored
            ' "LIBRO". A Nothing name is searched as an empty string.
            Dim r = FirstRow(SqlHelper.ExecuteDataTable("SELECT * FROM eBooks WHERE UPPER(TRIM(Name)) = UPPER(TRIM(@p0))", If(name, "")))
            Return If(r Is Nothing, Nothing, FromRow(r))
        End Function

        ''' <summary>
        ''' Returns 0 when no book has this name, the same value GetBook(id) gives for a missing
        ''' book.
        ''' </summary>
        Public Function GetId(name As String) As Integer
            Dim b = GetBook(name)
            Return If(b Is Nothing, 0, b.Id)
        End Function

        ''' <summary>
        ''' Runs the same SELECT * lookup as GetBook(name) and only tests the result for Nothing.
        ''' </summary>
        Public Function ChkifBookExists(name As String) As Boolean
            Return GetBook(name) IsNot Nothing
        End Function

        ''' <summary>The fields every book's header has: NUM_DOC and usuario (section "E"); none for other sections.</summary>
        Public Function GetFixedFields(section As String) As CLS_Template_Field_Collection
            Dim c As New CLS_Template_Field_Collection
            ' The section is trimmed and compared case-insensitively, so " e " also gets the two
            ' fields. Nothing, "D" or any other text gets an empty collection.
            If String.Equals(If(section, "").Trim(), "E", StringComparison.OrdinalIgnoreCase) Then
                ' TabIndex -2 and -1 sort these ahead of template fields whose TabIndex is 0 or
                ' more. They are read-only because Save fills NUM_DOC with max + 1 and usuario
                ' with the login.
                c.Add(New CLS_Template_Fields With {.Section = "E", .FieldName = "NUM_DOC", .Description = "Número de documento",
                                                    .FieldType = "NUMERO", .TabIndex = -2, .Width = 100, .isReadOnly = True})
                c.Add(New CLS_Template_Fields With {.Section = "E", .FieldName = "usuario", .Description = "Usuario",
                                                    .FieldType = "TEXTO", .TabIndex = -1, .Width = 100, .isReadOnly = True})
            End If
            Return c
        End Function

    End Class

    ''' <summary>A field of a template (table eBookTemplateFields). Section "E" header, "D" detail.</summary>
    Public Class CLS_Template_Fields
        Public Property Id As Integer
        Public Property TemplateId As Integer
        ''' <summary>
        ''' For a new instance, each String property starts as "" rather than Nothing. FromRow trims
        ''' Section, FieldName and FieldType but leaves Description and Formula as stored.
        ''' </summary>
        Public Property Section As String = ""
        Public Property FieldName As String = ""
        Public Property Description As String = ""
        ''' <summary>CLAVE, TEXTO, NUMERO, FECHA, SINO or ARCHIVO.</summary>
        Public Property FieldType As String = ""
        Public Property PageIndex As Integer
        Public Property Coord_X As Integer
        Public Property Coord_Y As Integer
        Public Property Width As Integer
        ''' <summary>
        ''' Sets the order of fields in getTemplateFields and SortFieldsByTabIndex. The fixed header
        ''' fields use -2 and -1.
        ''' </summary>
        Public Property TabIndex As Integer
        Public Property MultiLine As Boolean
        Public Property Hide As Boolean
        Public Property isMandatory As Boolean
        Public Property isTotalizable As Boolean
        ''' <summary>
        ''' getBaseFields keeps only the fields where this is True.
        ''' </summary>
        Public Property isBaseField As Boolean
        Public Property isReadOnly As Boolean
        ''' <summary>An expression over other fields, named in square brackets: [CANTIDAD]*[PRECIO].</summary>
        Public Property Formula As String = ""
        Public Property CalculationOrder As Integer
        ''' <summary>For a NUMERO field: the id of the book whose document number it holds (0 none).</summary>
        Public Property LinkToBook As Integer
        Public Property Length As Integer

        Public Overrides Function ToString() As String
            ' In VB, a Nothing Description compares equal to "", so such a field also shows its
            ' FieldName.
            Return If(Description <> "", Description, FieldName)
        End Function

        Friend Shared Function FromRow(r As DataRow) As CLS_Template_Fields
            Return New CLS_Template_Fields With {
                .Id = RInt(r, "Id"), .TemplateId = RInt(r, "TemplateId"), .Section = RStr(r, "Section").Trim(),
                .FieldName = RStr(r, "FieldName").Trim(), .Description = RStr(r, "Description"), .FieldType = RStr(r, "FieldType").Trim(),
                .PageIndex = RInt(r, "PageIndex"), .Coord_X = RInt(r, "Coord_X"), .Coord_Y = RInt(r, "Coord_Y"),
                .Width = RInt(r, "Width"), .TabIndex = RInt(r, "TabIndex"), .MultiLine = RBool(r, "MultiLine"),
                .Hide = RBool(r, "Hide"), .isMandatory = RBool(r, "isMandatory"), .isTotalizable = RBool(r, "isTotalizable"),
                .isBaseField = RBool(r, "isBaseField"), .isReadOnly = RBool(r, "isReadOnly"), .Formula = RStr(r, "Formula"),
                .CalculationOrder = RInt(r, "CalculationOrder"), .LinkToBook = RInt(r, "LinkToBook"), .Length = RInt(r, "Length")}
        End Function
    End Class

    ''' <summary>
    ''' Because it inherits List, the LINQ results in the helpers below are wrapped back into this
    ''' type through the IEnumerable constructor.
    ''' </summary>
    Public Class CLS_Template_Field_Collection
        Inherits List(Of CLS_Template_Fields)

        Public Sub New()
        End Sub

        Public Sub New(items As IEnumerable(Of CLS_Template_Fields))
            ' Copies the sequence into a new list. Later Add or Remove calls on either list do not
            ' affect the other, but both hold the same field objects.
            MyBase.New(items)
        End Sub

        ''' <summary>The fields of a template's section ("E" or "D"), by TabIndex. Never Nothing.</summary>
        Public Shared Function getTemplateFields(templateId As Integer, section As String) As CLS_Template_Field_Collection
            ' The section is trimmed and upper-cased in SQL, so "d" matches "D". Fields with equal
            ' TabIndex are ordered by Id, which keeps the order the same on every load.
            Dim dt = SqlHelper.ExecuteDataTable("SELECT * FROM eBookTemplateFields WHERE TemplateId = @p0 AND UPPER(TRIM(Section)) = UPPER(TRIM(@p1)) ORDER BY TabIndex, Id",
                                                templateId, If(section, ""))
            Dim c As New CLS_Template_Field_Collection
            For Each r As DataRow In dt.Rows
                c.Add(CLS_Template_Fields.FromRow(r))
            Next
            Return c
        End Function

        ''' <summary>A new collection ordered by TabIndex (stable); Nothing entries dropped. Never Nothing.</summary>
        Public Shared Function SortFieldsByTabIndex(c As CLS_Template_Field_Collection) As CLS_Template_Field_Collection
            If c Is Nothing Then Return New CLS_Template_Field_Collection
            ' The input collection is left unchanged. For example, TabIndex 3, 1, 3 becomes 1,
            ' then the first 3, then the second 3.
            Return New CLS_Template_Field_Collection(c.Where(Function(f) f IsNot Nothing).OrderBy(Function(f) f.TabIndex))
        End Function

        ''' <summary>Only the fields marked isBaseField. Never Nothing.</summary>
        Public Shared Function getBaseFields(c As CLS_Template_Field_Collection) As CLS_Template_Field_Collection
            If c Is Nothing Then Return New CLS_Template_Field_Collection
            ' Entries that are Nothing are dropped along with the fields not marked isBaseField.
            Return New CLS_Template_Field_Collection(c.Where(Function(f) f IsNot Nothing AndAlso f.isBaseField))
        End Function

        ''' <summary>A new collection with a's fields then b's; either may be Nothing.</summary>
        Public Shared Operator +(a As CLS_Template_Field_Collection, b As CLS_Template_Field_Collection) As CLS_Template_Field_Collection
            ' Unlike the two helpers above, this keeps any Nothing entries of a or b. CLS_Template
            ' uses it to put the header fields before the detail fields.
            Dim c As New CLS_Template_Field_Collection
            If a IsNot Nothing Then c.AddRange(a)
            If b IsNot Nothing Then c.AddRange(b)
            Return c
        End Operator
    End Class

    ''' <summary>A template (view) of a book: table eBookTemplates plus its pages, complementary controls and fields.</summary>
    Public Class CLS_Template
        Public Property Id As Integer
        Public Property ParentTemplate As Integer
        Public Property Description As String = ""
        Public Property Pages As New List(Of CLS_TemplateHeaderPageInfo)
        Public Property ComplementaryControls As New List(Of CLS_ComplementaryTemplateControlInfo)
        ''' <summary>Header fields then detail fields.</summary>
        Public Property Fields As New CLS_Template_Field_Collection

        ''' <summary>
        ''' Everything is loaded on construction: the template row, its pages, the complementary
        ''' controls and the fields of sections E and D. Creating an instance therefore costs
        ''' several queries.
        ''' </summary>
        Public Sub New(id As Integer)
            Me.Id = id
            Dim t = FirstRow(SqlHelper.ExecuteDataTable("SELECT * FROM eBookTemplates WHERE Id = @p0", id))
            ParentTemplate = RInt(t, "ParentTemplate")
            Description = RStr(t, "Description")
            ' Each page's Id is read from its NUM_DOC column. Pages sharing an Order value are
            ' ordered by NUM_DOC.
            For Each r As DataRow In SqlHelper.ExecuteDataTable("SELECT * FROM eBookTemplatePages WHERE TemplateId = @p0 ORDER BY [Order], NUM_DOC", id).Rows
                Pages.Add(New CLS_TemplateHeaderPageInfo With {.Id = RInt(r, "NUM_DOC"), .TemplateId = RInt(r, "TemplateId"),
                          .Name = RStr(r, "Name"), .Description = RStr(r, "Description"), .Order = RInt(r, "Order")})
            Next
            ' Replaces the empty list from the initializer. The lookup also reads the eBooks
            ' registry to find the controls' table.
            ComplementaryControls = New InternalBooks.CLS_ComplementaryTemplateControls().GetByTemplateId(id)
            Fields = CLS_Template_Field_Collection.getTemplateFields(id, "E") + CLS_Template_Field_Collection.getTemplateFields(id, "D")
        End Sub
    End Class

    ''' <summary>CRM link of a book's document; only keeps the number.</summary>
    Public Class CLS_CRM
        Public Property Book As CLS_BookInfo
        Public Property NumDocto As Integer

        Public Sub New(book As CLS_BookInfo)
            ' The book is stored as given, including Nothing. Neither this constructor nor
            ' setNumDocto touches the database.
            Me.Book = book
        End Sub

        Public Sub setNumDocto(n As Integer)
            NumDocto = n
        End Sub
    End Class

    ''' <summary>Session variables (table SessionVariables: SessionId, Name, Value).</summary>
    Public Class CLS_SESS_VARS
        ''' <summary>
        ''' Fixed at construction, so every query of an instance reads the same session.
        ''' </summary>
        Private ReadOnly m_SessionId As Integer

        Public Sub New(sessionId As Integer)
            m_SessionId = sessionId
        End Sub

        ''' <summary>The session id when the session has variables, else 0.</summary>
        Public Function getSessionId() As Integer
            Dim n = SqlHelper.ExecuteScalar("SELECT COUNT(*) FROM SessionVariables WHERE SessionId = @p0", m_SessionId)
            ' CLng accepts the count whatever integer type it comes back as. A session with no
            ' rows gives 0, so 0 cannot tell an empty session apart from session id 0.
            Return If(n IsNot Nothing AndAlso CLng(n) > 0, m_SessionId, 0)
        End Function

        ''' <summary>The value of a variable ("" when missing). Variables are never deleted: delete is set False.</summary>
        Public Function getVar(name As String, ByRef delete As Boolean) As String
            ' Set before the lookup, so the caller gets False even when the variable is missing.
            delete = False
            ' The name is matched case-insensitively through UPPER but is not trimmed. A Nothing
            ' name is searched as "".
            Dim v = SqlHelper.ExecuteScalar("SELECT Value FROM SessionVariables WHERE SessionId = @p0 AND UPPER(Name) = UPPER(@p1)", m_SessionId, If(name, ""))
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            ' A stored "  x " comes back as "x".
            Return CStr(SqlHelper.ConvertValue(v, GetType(String))).Trim()
        End Function
    End Class

End Namespace

Namespace Global.LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks

    ''' <summary>
    ''' Complementary controls of templates: the internal book BookName, registered in eBooks; its
    ''' header table (eBookComplementaryControls unless the registry says otherwise) is keyed by NUM_DOC.
    ''' </summary>
    Public Class CLS_ComplementaryTemplateControls
        Public Const DefaultTableName As String = "eBookComplementaryControls"

        Public ReadOnly Property BookName As String = "CONTROLES_COMPLEMENTARIOS"

        ''' <summary>
        ''' The registry is queried on every call. A registered book with a non-blank
        ''' HeaderTableName wins over the default, while an unregistered book gives the default.
        ''' </summary>
        Private Function TableName() As String
            Dim b = New CLS_Book().GetBook(BookName)
            If b IsNot Nothing AndAlso b.HeaderTableName.Trim() <> "" Then Return b.HeaderTableName.Trim()
            Return DefaultTableName
        End Function

        Public Function GetByTemplateId(templateId As Integer) As List(Of CLS_ComplementaryTemplateControlInfo)
            Dim result As New List(Of CLS_ComplementaryTemplateControlInfo)
            ' The table name is placed in brackets in the SQL text rather than passed as a
            ' parameter. Controls are ordered by NUM_DOC, which also becomes each control's Id.
            Dim dt = SqlHelper.ExecuteDataTable(String.Format("SELECT * FROM [{0}] WHERE TemplateId = @p0 ORDER BY NUM_DOC", TableName()), templateId)
            For Each r As DataRow In dt.Rows
                result.Add(New CLS_ComplementaryTemplateControlInfo With {
                    .Id = RInt(r, "NUM_DOC"), .TemplateId = RInt(r, "TemplateId"), .Name = RStr(r, "Name"), .Caption = RStr(r, "Caption"),
                    .ControlType = CType(RInt(r, "ControlType"), CLS_ComplementaryTemplateControlInfo.eTemplateComplementaryControlTypes),
                    .PageIndex = RInt(r, "PageIndex"), .CoordX = RInt(r, "CoordX"), .CoordY = RInt(r, "CoordY"),
                    .Width = RInt(r, "Width"), .Height = RInt(r, "Height"), .Query = RStr(r, "Query")})
            Next
            Return result
        End Function
    End Class

    ''' <summary>Special events of books (internal table eBookSpecialEvents, key NUM_DOC).</summary>
    Public Class CLS_BookSpecialEvent
        ''' <summary>The events of info.BookId (all books when 0), of info.EventTypeId only when it is set.</summary>
        Public Shared Function FindBy(info As BookSpecialEventInfo) As List(Of BookSpecialEventInfo)
            Dim result As New List(Of BookSpecialEventInfo)
            ' A Nothing info is replaced by a new instance, whose default BookId and EventTypeId
            ' then decide the filter.
            If info Is Nothing Then info = New BookSpecialEventInfo
            ' An argument of 0 disables its condition. For example, BookId 5 with EventTypeId 0
            ' returns every event of book 5, and 0 with 0 returns all events.
            Dim dt = SqlHelper.ExecuteDataTable("SELECT * FROM eBookSpecialEvents WHERE (@p0 = 0 OR BookId = @p0) AND (@p1 = 0 OR EventTypeId = @p1) ORDER BY NUM_DOC",
                                                info.BookId, CInt(info.EventTypeId))
            For Each r As DataRow In dt.Rows
                result.Add(New BookSpecialEventInfo With {
                    .Id = RInt(r, "NUM_DOC"), .BookId = RInt(r, "BookId"),
                    .EventTypeId = CType(RInt(r, "EventTypeId"), BookSpecialEventInfo.eEventType),
                    .xBookDelegateName = RStr(r, "xBookDelegateName").Trim(), .InParameters = RStr(r, "InParameters"),
                    .OutParameters = RStr(r, "OutParameters")})
            Next
            Return result
        End Function
    End Class

End Namespace
