' Runs a job as the example host does, answers the message boxes it opens and records their texts.
Imports System.IO
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Ui
    Implements IDisposable

    ''' <summary>The texts of the message boxes shown while this instance lives, in order.</summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>Answers given to the message boxes in turn; OK once they run out, which a yes/no box takes as neither.</summary>
    Public ReadOnly Answers As New Queue(Of DialogResult)
    ''' <summary>What to do with a form other than a message box that a job opens modally.</summary>
    Public Property OnDialog As Action(Of Form)

    Private WithEvents Watch As New Timer With {.Interval = 40}
    Private ReadOnly Handled As New HashSet(Of Form)

    ''' <summary>A fresh database from the schema and the example's seed, and the given user signed in.</summary>
    Public Sub New(Optional login As String = "demo", Optional permisos As String = "8")
        Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
        LORVAVEX.PROCNASA.DataAccess.SqlHelper.CHKConnections = Nothing
        If File.Exists("ebook-tests.db") Then File.Delete("ebook-tests.db")
        eBookExample.Program.PrepareDatabase()
        eBookExample.Program.SignIn({"--user", login, "--permisos", permisos})
        Watch.Start()
    End Sub

    ''' <summary>Processes window messages for the given time.</summary>
    Public Shared Sub Pump(Optional milliseconds As Integer = 300)
        Dim until = DateTime.Now.AddMilliseconds(milliseconds)
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop While DateTime.Now < until
    End Sub

    ''' <summary>
    ''' Input as a user gives it: each xdotool command (type TEXT, key KEYS, ...) reaches the focused window, and
    ''' the program's own message loop handles it until no dialog is open; an exception that the loop meets fails the test.
    ''' </summary>
    Public Shared Sub Input(ParamArray commands As String())
        For Each line In commands
            Process.Start("xdotool", line).WaitForExit()
        Next
        Dim failure As Exception = Nothing
        Dim context As New ApplicationContext
        Dim settle As New Timer With {.Interval = 400}
        AddHandler settle.Tick, Sub()
                                    If Application.OpenForms.Cast(Of Form)().Any(Function(f) f.Modal) Then Return
                                    settle.Stop()
                                    context.ExitThread()
                                End Sub
        Dim onError As Threading.ThreadExceptionEventHandler = Sub(sender, e)
                                                                    failure = e.Exception
                                                                    context.ExitThread()
                                                                End Sub
        AddHandler Application.ThreadException, onError
        settle.Start()
        Application.Run(context)
        RemoveHandler Application.ThreadException, onError
        settle.Dispose()
        If failure IsNot Nothing Then Throw failure
    End Sub

    ''' <summary>A click on a control, at the given point or in its middle.</summary>
    Public Shared Sub Click(target As Control, Optional at As Point? = Nothing)
        Dim p = target.PointToScreen(If(at, New Point(target.Width \ 2, target.Height \ 2)))
        Input(String.Format("mousemove {0} {1}", p.X, p.Y), "click 1")
    End Sub

    ''' <summary>A click on a grid's cell, or on its row header when column is Nothing.</summary>
    Public Shared Sub ClickCell(grid As DataGridView, column As String, row As Integer)
        Dim r = grid.GetCellDisplayRectangle(If(column Is Nothing, -1, grid.Columns(column).Index), row, False)
        Click(grid, New Point(r.X + 5, r.Y + r.Height \ 2))
    End Sub

    ''' <summary>Opens the example's window for a book, as its start command does, and waits for the load.</summary>
    Public Function OpenBook(bookId As Integer) As eBookExample.HostForm
        Dim host = eBookExample.HostForm.ForBook(bookId)
        host.Show()
        Pump()
        Return host
    End Function

    Private Sub Watch_Tick(sender As Object, e As EventArgs) Handles Watch.Tick
        For Each form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not form.Modal OrElse Handled.Contains(form) Then Continue For
            If form.GetType().Name = "MessageBoxForm" Then
                Handled.Add(form)
                Messages.Add(CStr(form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)))
                form.DialogResult = If(Answers.Count > 0, Answers.Dequeue(), DialogResult.OK)
            ElseIf OnDialog IsNot Nothing Then
                Handled.Add(form)
                OnDialog.Invoke(form)
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Watch.Stop()
        For Each form In Application.OpenForms.Cast(Of Form)().ToList()
            form.Dispose()
        Next
        Pump(50)
    End Sub

End Class
