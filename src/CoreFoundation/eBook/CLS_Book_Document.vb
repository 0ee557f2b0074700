Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

Namespace Global.LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer

    ''' <summary>
    ''' One document of a book: its header row (dtEnc: CVE_ENC, NUM_DOC, usuario, one column per
    ''' header field) and detail rows (dtDet: IDDET, CVE_ENC, one column per detail field). Both tables
    ''' keep their identity for the life of the object (controls bind to them); loading clears and refills.
    ''' </summary>
    Public Class CLS_Book_Document
        Private Shared ReadOnly HeaderKeys As String() = {"CVE_ENC", "NUM_DOC", "usuario"}
        Private Shared ReadOnly DetailKeys As String() = {"IDDET", "CVE_ENC"}

        Public Property Book As CLS_BookInfo
        Public Property ParentBook As Integer
        Public Property dtEnc As CLS_BookTable
        Public Property dtDet As CLS_BookTable

        Public Sub New(book As CLS_BookInfo)
            Me.Book = If(book, New CLS_BookInfo)
            dtEnc = CLS_BookTable.FromSchema(Me.Book.HeaderTableName)
            dtDet = CLS_BookTable.FromSchema(Me.Book.DetailTableName)
        End Sub

        Private ReadOnly Property HeaderTable As String
            Get
                Return "[" & Book.HeaderTableName.Trim().Replace("]", "]]") & "]"
            End Get
        End Property

        Private ReadOnly Property DetailTable As String
            Get
                Return "[" & Book.DetailTableName.Trim().Replace("]", "]]") & "]"
            End Get
        End Property

        Private Shared Function Q(name As String) As String
            Return "[" & name.Replace("]", "]]") & "]"
        End Function

        Private Shared Function IsKey(name As String, keys As String()) As Boolean
            Return keys.Any(Function(k) String.Equals(k, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>The loaded header row (not deleted), or Nothing.</summary>
        Private Function HeaderRow() As DataRow
            If dtEnc Is Nothing Then Return Nothing
            For Each r As DataRow In dtEnc.Rows
                If r.RowState <> DataRowState.Deleted AndAlso r.RowState <> DataRowState.Detached Then Return r
            Next
            Return Nothing
        End Function

        Private Shared Function IsNewHeader(r As DataRow) As Boolean
            Return r Is Nothing OrElse IsDBNull(r("CVE_ENC")) OrElse CInt(r("CVE_ENC")) = 0
        End Function

        Private Sub ClearTables()
            dtDet.Clear()
            dtEnc.Clear()
            dtDet.AcceptChanges()
            dtEnc.AcceptChanges()
        End Sub

        ''' <summary>Loads document numDoc (with the SQL filter when not empty) and its detail rows by IDDET.</summary>
        Public Sub SetNumDocto(numDoc As Integer, Optional filter As String = "")
            ClearTables()
            Dim sql As String = String.Format("SELECT * FROM {0} WHERE NUM_DOC = @p0", HeaderTable)
            If Not String.IsNullOrWhiteSpace(filter) Then sql &= " AND (" & filter & ")"
            SqlHelper.FillTable(dtEnc, sql, numDoc)
            Dim hdr = HeaderRow()
            If hdr IsNot Nothing AndAlso Not IsDBNull(hdr("CVE_ENC")) Then
                SqlHelper.FillTable(dtDet, String.Format("SELECT * FROM {0} WHERE CVE_ENC = @p0 ORDER BY IDDET", DetailTable), hdr("CVE_ENC"))
            End If
            dtEnc.AcceptChanges()
            dtDet.AcceptChanges()
        End Sub

        ''' <summary>Loads the document whose number is the text; a blank or non-numeric text only clears.</summary>
        Public Sub SetNumDocto(text As String)
            If text IsNot Nothing AndAlso IsNumeric(text.Trim()) Then
                SetNumDocto(CInt(text.Trim()), "")
            Else
                ClearTables()
            End If
        End Sub

        ''' <summary>Clears both tables and adds one fresh header row.</summary>
        Public Sub NewDocument()
            ClearTables()
            AddHeaderRow()
        End Sub

        ''' <summary>Adds a header row of a document not saved yet (NUM_DOC 0, CVE_ENC DBNull, usuario the login).</summary>
        Friend Sub AddHeaderRow()
            Dim r As DataRow = dtEnc.NewRow()
            If dtEnc.Columns.Contains("NUM_DOC") Then r("NUM_DOC") = 0
            If dtEnc.Columns.Contains("usuario") Then r("usuario") = gUsuario.Login
            dtEnc.Rows.Add(r)
        End Sub

        ''' <summary>1 when gUsuario may change the loaded document (a new one, his own, or he has
        ''' Admin_CatalogosGenerales); else 0.</summary>
        Public Function ValidateDocumentforModification() As Integer
            Dim hdr = HeaderRow()
            If IsNewHeader(hdr) Then Return 1
            If gUsuario Is Nothing Then Return 0
            If gUsuario.Permisos(EnumPermisos.Admin_CatalogosGenerales) Then Return 1
            If dtEnc.Columns.Contains("usuario") AndAlso
               String.Equals(hdr("usuario").ToString().Trim(), If(gUsuario.Login, "").Trim(), StringComparison.OrdinalIgnoreCase) Then Return 1
            Return 0
        End Function

        ''' <summary>True when a header NUMERO field of another book links to this book and that
        ''' book's header table holds this document's number in it.</summary>
        Public Function DocumentisUsedbyAnother() As Boolean
            Dim hdr = HeaderRow()
            If hdr Is Nothing OrElse IsDBNull(hdr("NUM_DOC")) Then Return False
            Dim links = SqlHelper.ExecuteDataTable(
                "SELECT f.FieldName, b.HeaderTableName FROM eBookTemplateFields f JOIN eBooks b ON b.TemplateId = f.TemplateId " &
                "WHERE UPPER(TRIM(f.FieldType)) = 'NUMERO' AND UPPER(TRIM(f.Section)) = 'E' AND f.LinkToBook = @p0 AND b.Id <> @p0", Book.Id)
            For Each l As DataRow In links.Rows
                Dim table As String = RStr(l, "HeaderTableName").Trim()
                Dim field As String = RStr(l, "FieldName").Trim()
                If table = "" OrElse field = "" Then Continue For
                If Not SqlHelper.GetSchemaTable(table).Columns.Contains(field) Then Continue For
                Dim n = SqlHelper.ExecuteScalar(String.Format("SELECT COUNT(*) FROM {0} WHERE {1} = @p0", Q(table), Q(field)), hdr("NUM_DOC"))
                If n IsNot Nothing AndAlso CLng(n) > 0 Then Return True
            Next
            Return False
        End Function

        ''' <summary>Deletes the loaded document's detail and header rows in one transaction and clears
        ''' the tables. Returns the number of rows deleted.</summary>
        Public Function Delete() As Integer
            Dim hdr = HeaderRow()
            If IsNewHeader(hdr) Then Return 0
            Dim cve As Integer = CInt(hdr("CVE_ENC"))
            Dim n As Integer = 0
            SqlHelper.RunInTransaction(Sub()
                                           n += SqlHelper.ExecuteNonQuery(String.Format("DELETE FROM {0} WHERE CVE_ENC = @p0", DetailTable), cve)
                                           n += SqlHelper.ExecuteNonQuery(String.Format("DELETE FROM {0} WHERE CVE_ENC = @p0", HeaderTable), cve)
                                       End Sub)
            ClearTables()
            Return n
        End Function

        ''' <summary>
        ''' Writes the document in one transaction (SqlHelper.CHKConnections when started): a new header
        ''' (CVE_ENC DBNull or 0) gets NUM_DOC = max + 1 and usuario = login and is inserted with its
        ''' detail rows; an existing one is updated and its deleted, modified and added detail rows
        ''' written. Returns NUM_DOC.
        ''' </summary>
        Public Function Save() As Integer
            Dim hdr = HeaderRow()
            If hdr Is Nothing Then Throw New Exception("No hay un documento que guardar.")
            Dim isNew As Boolean = IsNewHeader(hdr)
            Dim numDoc As Integer = If(IsDBNull(hdr("NUM_DOC")), 0, CInt(hdr("NUM_DOC")))
            Dim cve As Integer = If(isNew, 0, CInt(hdr("CVE_ENC")))
            Dim login As String = If(gUsuario Is Nothing, "", gUsuario.Login)
            Dim detailIds As New Dictionary(Of DataRow, Integer)

            SqlHelper.RunInTransaction(
                Sub()
                    Dim cols = dtEnc.Columns.Cast(Of DataColumn)().Where(Function(c) Not String.Equals(c.ColumnName, "CVE_ENC", StringComparison.OrdinalIgnoreCase)).ToList()
                    Dim values As New List(Of Object)
                    If isNew Then
                        numDoc = CInt(SqlHelper.ExecuteScalar(String.Format("SELECT IFNULL(MAX(NUM_DOC), 0) + 1 FROM {0}", HeaderTable)))
                        For Each c In cols
                            If String.Equals(c.ColumnName, "NUM_DOC", StringComparison.OrdinalIgnoreCase) Then
                                values.Add(numDoc)
                            ElseIf String.Equals(c.ColumnName, "usuario", StringComparison.OrdinalIgnoreCase) Then
                                values.Add(login)
                            Else
                                values.Add(hdr(c))
                            End If
                        Next
                        SqlHelper.ExecuteNonQuery(InsertSql(HeaderTable, cols), values.ToArray())
                        cve = CInt(SqlHelper.ExecuteScalar("SELECT last_insert_rowid()"))
                    Else
                        For Each c In cols
                            values.Add(hdr(c))
                        Next
                        values.Add(cve)
                        SqlHelper.ExecuteNonQuery(String.Format("UPDATE {0} SET {1} WHERE CVE_ENC = @p{2}", HeaderTable,
                                                  String.Join(", ", cols.Select(Function(c, i) Q(c.ColumnName) & " = @p" & i)), cols.Count), values.ToArray())
                    End If

                    Dim dcols = dtDet.Columns.Cast(Of DataColumn)().Where(Function(c) Not String.Equals(c.ColumnName, "IDDET", StringComparison.OrdinalIgnoreCase)).ToList()
                    For Each r As DataRow In dtDet.Rows
                        Select Case r.RowState
                            Case DataRowState.Deleted
                                If Not isNew AndAlso Not IsDBNull(r("IDDET", DataRowVersion.Original)) Then
                                    SqlHelper.ExecuteNonQuery(String.Format("DELETE FROM {0} WHERE IDDET = @p0 AND CVE_ENC = @p1", DetailTable),
                                                              r("IDDET", DataRowVersion.Original), cve)
                                End If
                            Case DataRowState.Added, DataRowState.Modified, DataRowState.Unchanged
                                Dim newRow As Boolean = isNew OrElse r.RowState = DataRowState.Added OrElse IsDBNull(r("IDDET"))
                                If Not newRow AndAlso r.RowState = DataRowState.Unchanged Then Continue For
                                If newRow AndAlso IsEmptyDetail(r) Then Continue For
                                Dim dv As New List(Of Object)
                                For Each c In dcols
                                    dv.Add(If(String.Equals(c.ColumnName, "CVE_ENC", StringComparison.OrdinalIgnoreCase), cve, r(c)))
                                Next
                                If newRow Then
                                    SqlHelper.ExecuteNonQuery(InsertSql(DetailTable, dcols), dv.ToArray())
                                    detailIds(r) = CInt(SqlHelper.ExecuteScalar("SELECT last_insert_rowid()"))
                                Else
                                    dv.Add(r("IDDET"))
                                    SqlHelper.ExecuteNonQuery(String.Format("UPDATE {0} SET {1} WHERE IDDET = @p{2}", DetailTable,
                                                              String.Join(", ", dcols.Select(Function(c, i) Q(c.ColumnName) & " = @p" & i)), dcols.Count), dv.ToArray())
                                End If
                        End Select
                    Next
                End Sub)

            ' Only after the statements succeeded: write the assigned keys back into the tables.
            If isNew Then
                hdr("CVE_ENC") = cve
                hdr("NUM_DOC") = numDoc
                If dtEnc.Columns.Contains("usuario") Then hdr("usuario") = login
            End If
            For Each r As DataRow In dtDet.Rows
                If r.RowState = DataRowState.Deleted Then Continue For
                If dtDet.Columns.Contains("CVE_ENC") Then r("CVE_ENC") = cve
                Dim id As Integer
                If detailIds.TryGetValue(r, id) Then r("IDDET") = id
            Next
            ' Empty new rows that were not written are dropped.
            For Each r As DataRow In dtDet.Rows.Cast(Of DataRow)().ToList()
                If r.RowState <> DataRowState.Deleted AndAlso IsDBNull(r("IDDET")) Then dtDet.Rows.Remove(r)
            Next
            dtEnc.AcceptChanges()
            dtDet.AcceptChanges()
            Return numDoc
        End Function

        Private Shared Function InsertSql(table As String, cols As List(Of DataColumn)) As String
            Return String.Format("INSERT INTO {0} ({1}) VALUES ({2})", table,
                                 String.Join(", ", cols.Select(Function(c) Q(c.ColumnName))),
                                 String.Join(", ", cols.Select(Function(c, i) "@p" & i)))
        End Function

        ''' <summary>A detail row with no value but its keys (Mono's grid commits one when its new-row line is entered): not saved, nor calculated or checked.</summary>
        Friend Shared Function IsEmptyDetail(r As DataRow) As Boolean
            For Each c As DataColumn In r.Table.Columns
                If IsKey(c.ColumnName, DetailKeys) Then Continue For
                Dim v = r(c)
                If IsDBNull(v) Then Continue For
                If TypeOf v Is String AndAlso CStr(v).Trim() = "" Then Continue For
                If TypeOf v Is Boolean AndAlso Not CBool(v) Then Continue For
                Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' Copies document numDoc of book bookId into this document's tables as a NEW document: header
        ''' values matched by column name (case-insensitive; CVE_ENC, NUM_DOC, usuario skipped), detail
        ''' rows added as new rows (IDDET, CVE_ENC skipped).
        ''' </summary>
        Public Sub ImportDocument(bookId As Integer, numDoc As Integer)
            Dim srcBook = New CLS_Book().GetBook(bookId)
            If srcBook.Id = 0 Then Throw New Exception(String.Format("No se encontró el book {0}.", bookId))
            Dim src As New CLS_Book_Document(srcBook)
            src.SetNumDocto(numDoc)
            If src.dtEnc.Rows.Count = 0 Then Throw New Exception(String.Format("El documento {0} a importar no existe.", numDoc))

            ' The row is filled before it is added: bound editors show the values of a row as it arrives.
            ClearTables()
            Dim hdr As DataRow = dtEnc.NewRow()
            If dtEnc.Columns.Contains("usuario") Then hdr("usuario") = gUsuario.Login
            CopyValues(src.dtEnc.Rows(0), hdr, HeaderKeys)
            dtEnc.Rows.Add(hdr)
            For Each sr As DataRow In src.dtDet.Rows
                Dim r As DataRow = dtDet.NewRow()
                CopyValues(sr, r, DetailKeys)
                dtDet.Rows.Add(r)
            Next
        End Sub

        Private Shared Sub CopyValues(source As DataRow, target As DataRow, keys As String())
            For Each c As DataColumn In source.Table.Columns
                If IsKey(c.ColumnName, keys) OrElse Not target.Table.Columns.Contains(c.ColumnName) Then Continue For
                Dim tc As DataColumn = target.Table.Columns(c.ColumnName)
                Try
                    target(tc) = SqlHelper.ConvertValue(source(c), tc.DataType)
                Catch
                    ' A value that does not fit the target column's type is left empty.
                End Try
            Next
        End Sub

    End Class

    ''' <summary>A book's header or detail table; dt(i) is its i-th row.</summary>
    Public Class CLS_BookTable
        Inherits DataTable

        Public Sub New()
        End Sub

        Public Sub New(tableName As String)
            MyBase.New(tableName)
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As DataRow
            Get
                Return Rows(index)
            End Get
        End Property

        ''' <summary>An empty table with the columns of the database table (SqlHelper.GetSchemaTable); Boolean columns default to False.</summary>
        Public Shared Function FromSchema(tableName As String) As CLS_BookTable
            Dim t As New CLS_BookTable(If(tableName, ""))
            For Each c As DataColumn In SqlHelper.GetSchemaTable(tableName).Columns
                Dim nc = t.Columns.Add(c.ColumnName, c.DataType)
                If c.DataType Is GetType(Boolean) Then nc.DefaultValue = False
            Next
            Return t
        End Function
    End Class

End Namespace
