' The example's window: a ribbon with the control's page, the status items the control expects, and an exit item.
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraEditors.Repository
Imports LORVAVEX.MINETRA.WinForms.eBOOK
Imports LORVAVEX.MINETRA.WinForms.eBOOK.Controls

Public Class HostForm
    Inherits Form

    Public ReadOnly Ribbon As New RibbonControl With {.Dock = DockStyle.Top}
    Public ReadOnly StatusBar As New RibbonStatusBar With {.Dock = DockStyle.Bottom}
    Public ReadOnly FormNameItem As New BarStaticItem With {.Name = "FormNameBarStaticItem"}
    Public ReadOnly MessageItem As New BarStaticItem With {.Name = "ProgramMessageBarStaticItem"}
    Public ReadOnly ProgressItem As New BarEditItem With {.Name = "ProgressBarEditItem"}
    Public ReadOnly ProgressBar As New RepositoryItemProgressBar
    Public ReadOnly ExitItem As New BarButtonItem With {.Caption = "Salir", .Name = "ExitBarButtonItem"}
    Public ReadOnly SaveItem As New BarButtonItem With {.Caption = "Guardar", .Name = "IntegratorSaveBarButtonItem"}
    Public Property BookCapture As CTRL_BookCapture
    Public Property Integrator As CTRL_IntegratorCapture

    ''' <summary>
    ''' The constructor is private, so a window exists only through ForBook or ForIntegrator, each
    ''' of which wires its capture control to these shared items.
    ''' </summary>
    Private Sub New()
        Name = "HostForm"
        Text = "eBook"
        Size = New Size(1000, 720)
        ' The progress bar shows through this repository item. ForBook hands the same item to the
        ' control as RepositoryItemProgressBar1, so the control's step reads its Maximum from it.
        ProgressItem.Edit = ProgressBar
        StatusBar.ItemLinks.Add(FormNameItem)
        StatusBar.ItemLinks.Add(MessageItem)
        StatusBar.ItemLinks.Add(ProgressItem)
        ' ForBook gives this item to the control as its exit button, so the control's keyboard
        ' exits, which call PerformClick on it, also close this window.
        AddHandler ExitItem.ItemClick, Sub(sender, e) Close()
        Controls.Add(Ribbon)
        Controls.Add(StatusBar)
    End Sub

    ''' <summary>
    ''' Each call adds one more "Inicio" page holding a single group, with the items linked in the
    ''' order given.
    ''' </summary>
    Private Sub AddHostPage(ParamArray items As BarItem())
        Dim group As New RibbonPageGroup With {.Text = "eBook"}
        For Each item In items
            group.ItemLinks.Add(item)
        Next
        Dim page As New RibbonPage With {.Text = "Inicio"}
        page.Groups.Add(group)
        Ribbon.Pages.Add(page)
    End Sub

    ''' <summary>
    ''' BringToFront puts the control first in z-order, so Fill docking lays it out after the top
    ''' ribbon and bottom status bar and it takes only the space between them.
    ''' </summary>
    Private Sub AddWorkArea(control As Control)
        control.Dock = DockStyle.Fill
        Controls.Add(control)
        control.BringToFront()
    End Sub

    ''' <summary>A window that captures documents of one book.</summary>
    Public Shared Function ForBook(bookId As Integer) As HostForm
        Dim host As New HostForm
        host.BookCapture = New CTRL_BookCapture With {
            .BookId = bookId, .FormParent = host,
            .FormNameBarStaticItem = host.FormNameItem, .ProgramMessageBarStaticItem = host.MessageItem,
            .ProgressBarEditItem = host.ProgressItem, .RepositoryItemProgressBar1 = host.ProgressBar,
            .ExitBarButtonItem = host.ExitItem}
        ' The control's own ribbon page is added before the host page, so it shows first.
        host.Ribbon.Pages.Add(host.BookCapture.EbookCapturaRibbonPage)
        host.AddHostPage(host.ExitItem)
        host.AddWorkArea(host.BookCapture)
        ' Loading waits for Shown, which fires once, after the control is docked in the visible
        ' window.
        AddHandler host.Shown, Sub(sender, e) host.BookCapture.LoadData()
        Return host
    End Function

    ''' <summary>A window that captures an integrator's general document and its related pages.</summary>
    Public Shared Function ForIntegrator(key As String, selectedId As Integer) As HostForm
        Dim host As New HostForm
        host.Integrator = New CTRL_IntegratorCapture With {.IntegratorKey = key, .SelectedId = selectedId, .ParentRibbonControl = host.Ribbon}
        AddHandler host.SaveItem.ItemClick, Sub(sender, e) host.Integrator.Save()
        host.AddHostPage(host.SaveItem, host.ExitItem)
        host.AddWorkArea(host.Integrator)
        ' This handler is added before the one Program adds after CreateHost returns. When
        ' LoadData fails, the window closes here, and Program's handler then finds it disposed and
        ' exits the application.
        AddHandler host.Shown, Sub(sender, e)
                                   Try
                                       host.Integrator.LoadData()
                                   Catch ex As Exception
                                       MessageBox.Show(ex.Message, "Información", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                       host.Close()
                                   End Try
                               End Sub
        Return host
    End Function

End Class
