' The example host: signs a user in, seeds its database when missing and opens a capture control.
'   eBookExample.exe [--user LOGIN] [--permisos 0,8] [--session N] BOOK_ID
'   eBookExample.exe [--user LOGIN] [--permisos 0,8] --integrator KEY [DOCUMENT]
Imports System.Configuration
Imports System.IO
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess

Public Module Program

    <STAThread>
    Public Sub Main(args As String())
        Application.EnableVisualStyles()
        PrepareDatabase()
        SignIn(args)
        Dim context As New ApplicationContext(CreateHost(args))
        ' On Mono the end of Application.Run goes to the closed window, lost when a message box followed its closing (a book not found).
        AddHandler context.MainForm.Shown, Sub() If context.MainForm.IsDisposed Then context.MainForm = Nothing : Application.Exit()
        Application.Run(context)
    End Sub

    ''' <summary>Creates the database named by the configuration, with the schema and the seed, when its file is missing.</summary>
    Public Sub PrepareDatabase()
        Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
        Dim settings = ConnectionSettings()
        If File.Exists(settings("data source")) Then Return
        For Each script In {Path.Combine("Data", "schema.sql"), "seed.sql"}
            SqlHelper.ExecuteNonQuery(File.ReadAllText(script))
        Next
    End Sub

    Private Function ConnectionSettings() As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        For Each part In ConfigurationManager.ConnectionStrings("eBook").ConnectionString.Split(";"c)
            Dim pair = part.Split("="c)
            If pair.Length = 2 Then result(pair(0).Trim.ToLower) = pair(1).Trim
        Next
        Return result
    End Function

    ''' <summary>Sets gUsuario from the users table: the login and permissions come from the command line or the configuration.</summary>
    Public Sub SignIn(args As String())
        Dim login = If(Argument(args, "--user"), ConfigurationManager.AppSettings("Login"))
        Dim granted = If(Argument(args, "--permisos"), ConfigurationManager.AppSettings("Permisos"))
        Dim users = SqlHelper.ExecuteDataTable("SELECT ID, Login, Iniciales FROM users WHERE Login = @p0", login)
        If users.Rows.Count = 0 Then Throw New ArgumentException("No existe el usuario " & login)
        gUsuario = New CLS_Usuario With {.ID = CInt(users.Rows(0)("ID")), .Login = login, .Iniciales = users.Rows(0)("Iniciales").ToString, .Permisos = New CLS_PERMISOS}
        For Each number In granted.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            gUsuario.Permisos(CInt(number)) = True
        Next
    End Sub

    Public Function CreateHost(args As String()) As HostForm
        Dim key = Argument(args, "--integrator")
        Dim rest = args.Where(Function(a, i) Not a.StartsWith("--") AndAlso (i = 0 OrElse Not args(i - 1).StartsWith("--"))).ToList()
        If key IsNot Nothing Then Return HostForm.ForIntegrator(key, If(rest.Count > 0, CInt(rest(0)), 0))
        Dim host = HostForm.ForBook(If(rest.Count > 0, CInt(rest(0)), 0))
        host.BookCapture.SessionId = CInt(If(Argument(args, "--session"), "0"))
        Return host
    End Function

    ''' <summary>A handler that a book's special event may name (eBookExample.Program.Confirm): asks the question given as InParameters.</summary>
    Public Function Confirm(owner As Form, inParameters As String, outParameters As String) As Boolean
        Return MessageBox.Show(owner, inParameters, "eBook", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes
    End Function

    Private Function Argument(args As String(), name As String) As String
        Dim index = Array.IndexOf(args, name)
        Return If(index >= 0 AndAlso index + 1 < args.Length, args(index + 1), Nothing)
    End Function

End Module
