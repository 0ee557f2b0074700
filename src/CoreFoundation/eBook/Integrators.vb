' The integrator's configuration and data (CTRL_IntegratorCapture).
' Internal books keep their rows in tables keyed by NUM_DOC (see src/Data/schema.sql).
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess

Namespace Global.LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks

    ''' <summary>An integrator: a general book (BookName, shown with view ViewKey) and its related pages.</summary>
    Public Class CLS_IntegratorConfig_Info
        Public Property Id As Integer
        Public Property Key As String = ""
        Public Property BookName As String = ""
        Public Property ViewKey As String = ""
        Public Property Pages As New List(Of CLS_IntegratorPage_Info)
    End Class

    ''' <summary>A page of an integrator: another book related to the general one (Header) or a report (Query).</summary>
    Public Class CLS_IntegratorPage_Info
        Public Enum ePageType
            Header = 0
            Query = 1
        End Enum
        Public Enum eRelationType
            OneToOne = 0
            OneToMany = 1
        End Enum

        ''' <summary>Field FieldName of the page's book takes the value of field ParentFieldName of the general book.</summary>
        Public Class CLS_FieldRelation_Info
            Public Property FieldName As String = ""
            Public Property ParentFieldName As String = ""
        End Class

        Public Property Id As Integer
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property BookName As String = ""
        Public Property ViewKey As String = ""
        Public Property ReportKey As String = ""
        Public Property PageType As ePageType
        Public Property RelationType As eRelationType
        Public Property FieldsRelations As New List(Of CLS_FieldRelation_Info)
    End Class

End Namespace

Namespace Global.LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks

    ''' <summary>Integrators (table eBookIntegrators).</summary>
    Public Class CLS_IntegratorConfig_BAL

        ''' <summary>The integrator with this id, with its pages; Nothing when there is none.</summary>
        Public Function GetIntegratorConfig(id As Integer) As EntityObjects.InternalBooks.CLS_IntegratorConfig_Info
            Return ToInfo(SqlHelper.ExecuteDataTable("SELECT * FROM eBookIntegrators WHERE NUM_DOC = @p0", id))
        End Function

        ''' <summary>The integrator with this key (case-insensitive, trimmed), with its pages; Nothing when there is none.</summary>
        Public Function GetIntegratorConfig(key As String) As EntityObjects.InternalBooks.CLS_IntegratorConfig_Info
            Return ToInfo(SqlHelper.ExecuteDataTable("SELECT * FROM eBookIntegrators WHERE UPPER(TRIM([Key])) = UPPER(TRIM(@p0))", If(key, "")))
        End Function

        Private Shared Function ToInfo(dt As DataTable) As EntityObjects.InternalBooks.CLS_IntegratorConfig_Info
            Dim r = FirstRow(dt)
            If r Is Nothing Then Return Nothing
            Dim info As New EntityObjects.InternalBooks.CLS_IntegratorConfig_Info With {
                .Id = RInt(r, "NUM_DOC"), .Key = RStr(r, "Key"), .BookName = RStr(r, "BookName"), .ViewKey = RStr(r, "ViewKey")}
            info.Pages = New CLS_IntegratorPage_BAL().GetPages(info.Id)
            Return info
        End Function
    End Class

    ''' <summary>Pages of integrators (table eBookIntegratorPages) and their field relations (eBookIntegratorFieldRelations).</summary>
    Public Class CLS_IntegratorPage_BAL

        ''' <summary>The integrator's pages in their order, each with its field relations.</summary>
        Public Function GetPages(integratorId As Integer) As List(Of EntityObjects.InternalBooks.CLS_IntegratorPage_Info)
            Dim result As New List(Of EntityObjects.InternalBooks.CLS_IntegratorPage_Info)
            For Each r As DataRow In SqlHelper.ExecuteDataTable("SELECT * FROM eBookIntegratorPages WHERE IntegratorId = @p0 ORDER BY [Order], NUM_DOC", integratorId).Rows
                Dim page As New EntityObjects.InternalBooks.CLS_IntegratorPage_Info With {
                    .Id = RInt(r, "NUM_DOC"), .Name = RStr(r, "Name"), .Description = RStr(r, "Description"),
                    .BookName = RStr(r, "BookName"), .ViewKey = RStr(r, "ViewKey"), .ReportKey = RStr(r, "ReportKey"),
                    .PageType = CType(RInt(r, "PageType"), EntityObjects.InternalBooks.CLS_IntegratorPage_Info.ePageType),
                    .RelationType = CType(RInt(r, "RelationType"), EntityObjects.InternalBooks.CLS_IntegratorPage_Info.eRelationType)}
                For Each f As DataRow In SqlHelper.ExecuteDataTable("SELECT * FROM eBookIntegratorFieldRelations WHERE PageId = @p0 ORDER BY NUM_DOC", page.Id).Rows
                    page.FieldsRelations.Add(New EntityObjects.InternalBooks.CLS_IntegratorPage_Info.CLS_FieldRelation_Info With {
                        .FieldName = RStr(f, "FieldName").Trim, .ParentFieldName = RStr(f, "ParentFieldName").Trim})
                Next
                result.Add(page)
            Next
            Return result
        End Function
    End Class

End Namespace

Namespace Global.LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer

    ''' <summary>Views: a key naming a template (table eBookViews).</summary>
    Public Class CLS_View
        ''' <summary>The template id of the view with this key (case-insensitive, trimmed); 0 when there is none.</summary>
        Public Function GetId(key As String) As Integer
            Dim v = SqlHelper.ExecuteScalar("SELECT TemplateId FROM eBookViews WHERE UPPER(TRIM([Key])) = UPPER(TRIM(@p0))", If(key, ""))
            Return If(v Is Nothing OrElse IsDBNull(v), 0, CInt(v))
        End Function
    End Class

    ''' <summary>Reads and writes the header tables of the integrator's related books.</summary>
    Public Class CLS_INTEGRATOR

        Private Shared Function HeaderTable(bookName As String) As String
            Dim book = New CLS_Book().GetBook(bookName)
            If book Is Nothing Then Throw New Exception(String.Format("No se encontró el Book con el nombre <{0}>", bookName))
            Return book.HeaderTableName.Trim
        End Function

        ''' <summary>NUM_DOC of the first document of the book that meets filter (an SQL condition); 0 when none does.</summary>
        Public Function GetDocumentId(bookName As String, filter As String) As Integer
            Dim sql = String.Format("SELECT NUM_DOC FROM [{0}]{1} ORDER BY NUM_DOC LIMIT 1", HeaderTable(bookName),
                                    If(String.IsNullOrWhiteSpace(filter), "", " WHERE " & filter))
            Dim v = SqlHelper.ExecuteScalar(sql)
            Return If(v Is Nothing OrElse IsDBNull(v), 0, CInt(v))
        End Function

        ''' <summary>
        ''' Rows FieldName, OldValue, NewValue: every header row of the book whose fields hold all the old
        ''' values gets the new ones.
        ''' </summary>
        Public Sub SaveRelationalFieldValue(bookName As String, dt As DataTable)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return
            Dim sets As New List(Of String), wheres As New List(Of String), values As New List(Of Object)
            For Each r As DataRow In dt.Rows
                sets.Add(String.Format("[{0}] = @p{1}", r("FieldName"), values.Count))
                values.Add(r("NewValue"))
            Next
            For Each r As DataRow In dt.Rows
                wheres.Add(String.Format("[{0}] = @p{1}", r("FieldName"), values.Count))
                values.Add(r("OldValue"))
            Next
            SqlHelper.ExecuteNonQuery(String.Format("UPDATE [{0}] SET {1} WHERE {2}", HeaderTable(bookName), String.Join(", ", sets), String.Join(" AND ", wheres)), values.ToArray())
        End Sub
    End Class

    ''' <summary>The header rows of a book that meet a filter, to edit as a list and write back with Update.</summary>
    Public Class CLS_BookDataset
        Private ReadOnly m_Table As String

        ''' <summary>The rows, typed as the table's columns; Nothing when the book does not exist.</summary>
        Public Property HeaderTable As DataTable

        Public Sub New(bookId As Integer, filter As String)
            Dim book = New CLS_Book().GetBook(bookId)
            If book.Id = 0 OrElse book.HeaderTableName.Trim = "" Then Return
            m_Table = book.HeaderTableName.Trim
            HeaderTable = SqlHelper.GetSchemaTable(m_Table)
            SqlHelper.FillTable(HeaderTable, String.Format("SELECT * FROM [{0}]{1} ORDER BY NUM_DOC", m_Table,
                                                           If(String.IsNullOrWhiteSpace(filter), "", " WHERE " & filter)))
            HeaderTable.AcceptChanges()
        End Sub

        ''' <summary>
        ''' Writes the deleted, modified and added rows (in SqlHelper.CHKConnections' transaction when started).
        ''' An added row gets NUM_DOC = max + 1 and usuario = the signed-in login.
        ''' </summary>
        Public Sub Update()
            If HeaderTable Is Nothing Then Return
            Dim login = If(Global.LORVAVEX.PROCNASA.GLOBAL.gUsuario Is Nothing, "", Global.LORVAVEX.PROCNASA.GLOBAL.gUsuario.Login)
            Dim cols = HeaderTable.Columns.Cast(Of DataColumn).Where(Function(c) Not c.ColumnName.Equals("CVE_ENC", StringComparison.OrdinalIgnoreCase)).ToList()
            Dim assigned As New Dictionary(Of DataRow, Tuple(Of Integer, Integer))
            SqlHelper.RunInTransaction(
                Sub()
                    For Each r As DataRow In HeaderTable.Rows
                        Select Case r.RowState
                            Case DataRowState.Deleted
                                SqlHelper.ExecuteNonQuery(String.Format("DELETE FROM [{0}] WHERE CVE_ENC = @p0", m_Table), r("CVE_ENC", DataRowVersion.Original))
                            Case DataRowState.Modified
                                Dim values = cols.Select(Function(c) r(c)).ToList()
                                values.Add(r("CVE_ENC"))
                                SqlHelper.ExecuteNonQuery(String.Format("UPDATE [{0}] SET {1} WHERE CVE_ENC = @p{2}", m_Table,
                                                          String.Join(", ", cols.Select(Function(c, i) String.Format("[{0}] = @p{1}", c.ColumnName, i))), cols.Count), values.ToArray())
                            Case DataRowState.Added
                                Dim numDoc = CInt(SqlHelper.ExecuteScalar(String.Format("SELECT IFNULL(MAX(NUM_DOC), 0) + 1 FROM [{0}]", m_Table)))
                                Dim values = cols.Select(Function(c) If(c.ColumnName.Equals("NUM_DOC", StringComparison.OrdinalIgnoreCase), numDoc,
                                                                     If(c.ColumnName.Equals("usuario", StringComparison.OrdinalIgnoreCase), login, r(c)))).ToArray()
                                SqlHelper.ExecuteNonQuery(String.Format("INSERT INTO [{0}] ({1}) VALUES ({2})", m_Table,
                                                          String.Join(", ", cols.Select(Function(c) "[" & c.ColumnName & "]")),
                                                          String.Join(", ", cols.Select(Function(c, i) "@p" & i))), values)
                                assigned(r) = Tuple.Create(CInt(SqlHelper.ExecuteScalar("SELECT last_insert_rowid()")), numDoc)
                        End Select
                    Next
                End Sub)
            For Each pair In assigned
                If HeaderTable.Columns.Contains("CVE_ENC") Then pair.Key("CVE_ENC") = pair.Value.Item1
                If HeaderTable.Columns.Contains("NUM_DOC") Then pair.Key("NUM_DOC") = pair.Value.Item2
                If HeaderTable.Columns.Contains("usuario") Then pair.Key("usuario") = login
            Next
            HeaderTable.AcceptChanges()
        End Sub
    End Class

    ''' <summary>Files attached to a book's fields (table eBookFileAttachments).</summary>
    Public Class CLS_FileFieldAttachmentBAL
        ''' <summary>
        ''' Stores the file at path as the attachment of field fieldName of row cveEnc (section "E" or "D") of the book,
        ''' replacing the previous one. Does nothing when path is not the full path of an existing file.
        ''' </summary>
        Public Sub UploadFile(bookId As Integer, section As String, cveEnc As String, fieldName As String, iniciales As String, path As String)
            If String.IsNullOrWhiteSpace(path) OrElse Not IO.Path.IsPathRooted(path) OrElse Not IO.File.Exists(path) Then Return
            Dim content = IO.File.ReadAllBytes(path)
            SqlHelper.RunInTransaction(
                Sub()
                    SqlHelper.ExecuteNonQuery("DELETE FROM eBookFileAttachments WHERE BookId = @p0 AND Section = @p1 AND CveEnc = @p2 AND FieldName = @p3",
                                              bookId, section, cveEnc, fieldName)
                    SqlHelper.ExecuteNonQuery("INSERT INTO eBookFileAttachments (BookId, Section, CveEnc, FieldName, Iniciales, FileName, Content, Fecha) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
                                              bookId, section, cveEnc, fieldName, iniciales, IO.Path.GetFileName(path), content, Date.Now)
                End Sub)
        End Sub
    End Class

End Namespace
