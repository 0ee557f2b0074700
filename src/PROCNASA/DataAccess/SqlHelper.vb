Imports Mono.Data.Sqlite

Namespace Global.LORVAVEX.PROCNASA

    ''' <summary>
    ''' One connection with one open transaction. While it is started and assigned to
    ''' SqlHelper.CHKConnections, every SqlHelper statement runs on it.
    ''' </summary>
    Public Class CLS_CHKConnections
        ''' <summary>
        ''' Set only by StartConnectionsAndTransactions and cleared by Close; SqlHelper.Run puts
        ''' this connection and its transaction on every command while the scope is active.
        ''' </summary>
        Public ReadOnly Property Connection As SqliteConnection
        Public ReadOnly Property Transaction As SqliteTransaction

        ''' <summary>
        ''' The transaction alone decides whether the scope is started, so a closed scope reports
        ''' False and SqlHelper falls back to opening one connection per statement.
        ''' </summary>
        Public ReadOnly Property IsStarted As Boolean
            Get
                Return _Transaction IsNot Nothing
            End Get
        End Property

        Public Sub StartConnectionsAndTransactions()
            ' Calling it twice keeps the first connection and transaction instead of opening a
            ' second one.
            If IsStarted Then Exit Sub
            ' Reads SqlHelper.ConnectionString, so a missing "eBook" configuration throws here,
            ' before any connection exists.
            _Connection = New SqliteConnection(DataAccess.SqlHelper.ConnectionString)
            _Connection.Open()
            _Transaction = _Connection.BeginTransaction()
        End Sub

        Public Sub CloseWithCommit()
            ' Close runs in Finally, so the connection is released even when Commit throws, and
            ' that exception still reaches the caller.
            Try
                If _Transaction IsNot Nothing Then _Transaction.Commit()
            Finally
                Close()
            End Try
        End Sub

        Public Sub CloseWithRollBack()
            Try
                ' Any rollback error is swallowed below, so this method only throws if Close
                ' itself throws.
                If _Transaction IsNot Nothing Then _Transaction.Rollback()
            Catch
                ' A transaction the connection already lost cannot be rolled back twice.
            Finally
                Close()
            End Try
        End Sub

        Private Sub Close()
            ' The transaction is disposed before its connection, and both fields are reset so
            ' IsStarted becomes False and the scope can be started again.
            If _Transaction IsNot Nothing Then _Transaction.Dispose()
            _Transaction = Nothing
            If _Connection IsNot Nothing Then _Connection.Dispose()
            _Connection = Nothing
        End Sub
    End Class

End Namespace

Namespace Global.LORVAVEX.PROCNASA.DataAccess

    ''' <summary>
    ''' Runs every statement against the SQLite database. Values go as parameters @p0, @p1 ... in
    ''' the order given. While CHKConnections holds a started transaction (or RunInTransaction is
    ''' running on this thread) statements run inside it; otherwise each opens its own connection.
    ''' </summary>
    Public Class SqlHelper

        ''' <summary>
        ''' Shared by every thread: while its owner has it started, statements from any thread join
        ''' its transaction.
        ''' </summary>
        Public Shared CHKConnections As CLS_CHKConnections

        ''' <summary>
        ''' One slot per thread, filled only while RunInTransaction runs its action, so other
        ''' threads never see this scope.
        ''' </summary>
        <ThreadStatic> Private Shared t_Scope As CLS_CHKConnections

        Private Shared m_ConnectionString As String

        ''' <summary>The "eBook" connection string of the host's configuration unless set here.
        ''' Example: Data Source=/path/ebook.db;Version=3</summary>
        Public Shared Property ConnectionString As String
            Get
                ' A value set through the setter wins; an empty or whitespace value falls back to
                ' the configuration entry.
                If Not String.IsNullOrWhiteSpace(m_ConnectionString) Then Return m_ConnectionString
                Dim cs = System.Configuration.ConfigurationManager.ConnectionStrings("eBook")
                If cs Is Nothing OrElse String.IsNullOrWhiteSpace(cs.ConnectionString) Then
                    Throw New Exception("No se encontró la cadena de conexión ""eBook"" en la configuración de la aplicación.")
                End If
                Return cs.ConnectionString
            End Get
            Set(value As String)
                m_ConnectionString = value
            End Set
        End Property

        ''' <summary>
        ''' The calling thread's RunInTransaction scope is preferred; the shared CHKConnections is
        ''' used only when that slot is empty or not started.
        ''' </summary>
        Private Shared Function ActiveScope() As CLS_CHKConnections
            If t_Scope IsNot Nothing AndAlso t_Scope.IsStarted Then Return t_Scope
            Dim chk = CHKConnections
            If chk IsNot Nothing AndAlso chk.IsStarted Then Return chk
            Return Nothing
        End Function

        ''' <summary>
        ''' Runs action in one transaction: the started CHKConnections when there is one (its owner
        ''' commits), otherwise an own transaction committed at the end and rolled back on error.
        ''' </summary>
        Public Shared Sub RunInTransaction(action As Action)
            ' A scope is already active, so the action joins it; committing or rolling back is
            ' left to whoever started that scope.
            If ActiveScope() IsNot Nothing Then
                action()
                Exit Sub
            End If
            Dim scope As New CLS_CHKConnections
            scope.StartConnectionsAndTransactions()
            t_Scope = scope
            Try
                action()
                ' The thread slot is cleared before the commit, so statements after this call no
                ' longer reach the closing connection.
                t_Scope = Nothing
                scope.CloseWithCommit()
            Catch
                ' Any exception from the action or from the commit lands here; the slot is
                ' cleared, the work is rolled back and the same exception is rethrown.
                t_Scope = Nothing
                scope.CloseWithRollBack()
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Each statement runs either on the active scope's connection and transaction or on its
        ''' own connection; work receives a command that has its connection and parameters set, and
        ''' its result is returned after the command (and any own connection) is disposed.
        ''' </summary>
        Private Shared Function Run(Of T)(sql As String, values() As Object, work As Func(Of SqliteCommand, T)) As T
            Dim scope = ActiveScope()
            Dim conn As SqliteConnection = Nothing
            Try
                Using cmd As New SqliteCommand(sql)
                    If scope IsNot Nothing Then
                        cmd.Connection = scope.Connection
                        cmd.Transaction = scope.Transaction
                    Else
                        ' Opened without a transaction, so the statement commits on its own as
                        ' soon as it runs.
                        conn = New SqliteConnection(ConnectionString)
                        conn.Open()
                        cmd.Connection = conn
                    End If
                    ' A ParamArray call with no values gives an empty array; only an explicit
                    ' Nothing skips this loop.
                    If values IsNot Nothing Then
                        For i As Integer = 0 To values.Length - 1
                            ' Names follow position: the third value becomes @p2 in the SQL text.
                            cmd.Parameters.Add(New SqliteParameter("@p" & i, ToDbValue(values(i))))
                        Next
                    End If
                    Return work(cmd)
                End Using
            Finally
                ' Disposed only when this call opened the connection; a scope's connection stays
                ' open for the following statements.
                If conn IsNot Nothing Then conn.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Turns .NET values into ones stored as plain SQLite types: Nothing becomes NULL, Decimal
        ''' and Single become Double, an enum becomes its Int32, True/False become 1/0 and a date
        ''' becomes invariant "yyyy-MM-dd HH:mm:ss" text.
        ''' </summary>
        Private Shared Function ToDbValue(v As Object) As Object
            If v Is Nothing Then Return DBNull.Value
            If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return Convert.ToDouble(v)
            If TypeOf v Is [Enum] Then Return Convert.ToInt32(v)
            If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
            If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            Return v
        End Function

        Public Shared Function ExecuteDataTable(sql As String, ParamArray values() As Object) As DataTable
            ' The adapter builds the columns from the reader, so the column types are whatever the
            ' provider reports for the result.
            Return Run(sql, values, Function(cmd)
                                        Dim dt As New DataTable
                                        Using da As New SqliteDataAdapter(cmd)
                                            da.Fill(dt)
                                        End Using
                                        Return dt
                                    End Function)
        End Function

        Public Shared Function ExecuteNonQuery(sql As String, ParamArray values() As Object) As Integer
            Return Run(sql, values, Function(cmd) cmd.ExecuteNonQuery())
        End Function

        ''' <summary>First column of the first row, or Nothing when there is no row.</summary>
        Public Shared Function ExecuteScalar(sql As String, ParamArray values() As Object) As Object
            Return Run(sql, values, Function(cmd) cmd.ExecuteScalar())
        End Function

        ''' <summary>
        ''' Appends the rows of the query to dt (a typed table such as GetSchemaTable returns),
        ''' matching columns by name and converting SQLite's values to the columns' types.
        ''' Returns the number of rows added.
        ''' </summary>
        Public Shared Function FillTable(dt As DataTable, sql As String, ParamArray values() As Object) As Integer
            Return Run(sql, values, Function(cmd)
                                        Dim n As Integer = 0
                                        Using rd = cmd.ExecuteReader()
                                            ' map(i) holds dt's column for result column i, or
                                            ' Nothing when dt has no column of that name, so extra
                                            ' query columns are dropped.
                                            Dim map(rd.FieldCount - 1) As DataColumn
                                            For i As Integer = 0 To rd.FieldCount - 1
                                                Dim name As String = rd.GetName(i)
                                                ' DataColumnCollection lookups ignore case, so a
                                                ' query column "num_doc" fills a table column
                                                ' "NUM_DOC".
                                                If dt.Columns.Contains(name) Then map(i) = dt.Columns(name)
                                            Next
                                            While rd.Read()
                                                Dim row As DataRow = dt.NewRow()
                                                For i As Integer = 0 To rd.FieldCount - 1
                                                    If map(i) Is Nothing Then Continue For
                                                    Dim raw As Object
                                                    Try
                                                        ' If the provider cannot return the value in its
                                                        ' typed form, the raw text is read and ConvertValue
                                                        ' parses it instead.
                                                        raw = rd.GetValue(i)
                                                    Catch
                                                        raw = rd.GetString(i)
                                                    End Try
                                                    ' Columns that the query does not return keep the
                                                    ' new row's default values.
                                                    row(map(i)) = ConvertValue(raw, map(i).DataType)
                                                Next
                                                dt.Rows.Add(row)
                                                n += 1
                                            End While
                                        End Using
                                        Return n
                                    End Function)
        End Function

        ''' <summary>
        ''' An empty table with the columns of tableName (PRAGMA table_info): INTEGER -> Int32,
        ''' REAL/FLOAT/DOUBLE/NUMERIC/DECIMAL -> Double, DATE/DATETIME/TIME -> DateTime,
        ''' BOOLEAN/BIT -> Boolean, anything else -> String. No columns when the table does not exist.
        ''' </summary>
        Public Shared Function GetSchemaTable(tableName As String) As DataTable
            ' A null name gives an unnamed table with no columns and no query.
            Dim dt As New DataTable(If(tableName, ""))
            If String.IsNullOrWhiteSpace(tableName) Then Return dt
            Dim info As DataTable = ExecuteDataTable(String.Format("PRAGMA table_info([{0}])", tableName.Replace("]", "]]")))
            For Each r As DataRow In info.Rows
                ' A column with no declared type gets "" and therefore maps to String.
                dt.Columns.Add(CStr(r("name")), MapDeclaredType(If(IsDBNull(r("type")), "", CStr(r("type")))))
            Next
            Return dt
        End Function

        ''' <summary>
        ''' The first matching test wins: "DATETIME" matches DATE, "BIGINT" matches INT and becomes
        ''' Int32, "DECIMAL(10,2)" becomes Double, and "VARCHAR(20)" matches nothing and becomes
        ''' String.
        ''' </summary>
        Private Shared Function MapDeclaredType(declared As String) As Type
            Dim t As String = If(declared, "").Trim().ToUpperInvariant()
            If t.Contains("BOOL") OrElse t = "BIT" Then Return GetType(Boolean)
            If t.Contains("DATE") OrElse t.Contains("TIME") Then Return GetType(DateTime)
            If t.Contains("INT") Then Return GetType(Int32)
            If t.Contains("REAL") OrElse t.Contains("FLOA") OrElse t.Contains("DOUB") OrElse t.Contains("NUMERIC") OrElse t.Contains("DECIMAL") OrElse t.Contains("MONEY") Then Return GetType(Double)
            Return GetType(String)
        End Function

        ''' <summary>Converts a value read from SQLite (Int64, Double, text, 0/1 ...) to target; DBNull stays DBNull.</summary>
        Public Shared Function ConvertValue(value As Object, target As Type) As Object
            If value Is Nothing OrElse IsDBNull(value) Then Return DBNull.Value
            ' A value already of the target type, or any value when target is Nothing or Object,
            ' is returned unchanged.
            If target Is Nothing OrElse target Is GetType(Object) OrElse target.IsInstanceOfType(value) Then Return value
            Dim inv = Globalization.CultureInfo.InvariantCulture
            Dim s As String = TryCast(value, String)
            If target Is GetType(String) Then
                ' Dates written to a text column use the same invariant format that ToDbValue
                ' stores.
                If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss", inv)
                Return Convert.ToString(value, inv)
            End If
            If s IsNot Nothing Then
                s = s.Trim()
                ' Blank text becomes NULL for every non-text target, so an empty number or date
                ' cell reads back as empty rather than failing.
                If s = "" Then Return DBNull.Value
                If target Is GetType(Boolean) Then
                    Select Case s.ToUpperInvariant()
                        ' Every other text, such as "0", "NO" or "F", becomes False.
                        Case "1", "TRUE", "T", "S", "SI", "Y", "YES" : Return True
                        Case Else : Return False
                    End Select
                End If
                If target Is GetType(DateTime) Then Return DateTime.Parse(s, inv, Globalization.DateTimeStyles.AllowWhiteSpaces)
                ' Text is parsed as Double and rounded, so "2.6" becomes 3; Math.Round rounds
                ' halves to even, so "2.5" becomes 2.
                If target Is GetType(Int32) Then Return CInt(Math.Round(Double.Parse(s, inv)))
                Return Convert.ChangeType(s, target, inv)
            End If
            ' SQLite stores booleans as numbers: 0 becomes False and any other number True.
            If target Is GetType(Boolean) Then Return Convert.ToDouble(value, inv) <> 0
            If target Is GetType(Int32) AndAlso (TypeOf value Is Double OrElse TypeOf value Is Single OrElse TypeOf value Is Decimal) Then
                Return CInt(Math.Round(Convert.ToDouble(value, inv)))
            End If
            If target Is GetType(DateTime) AndAlso (TypeOf value Is Double OrElse TypeOf value Is Long) Then
                ' A number in a date column: Julian day as SQLite's julianday() gives it.
                Return DateTime.FromOADate(Convert.ToDouble(value, inv) - 2415018.5)
            End If
            ' Other cases, for example an Int64 in an Int32 column, go through Convert.ChangeType,
            ' which throws when the number does not fit.
            Return Convert.ChangeType(value, target, inv)
        End Function

    End Class

End Namespace
