Imports BL = LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer

''' <summary>
''' A number field. When the field links to another book (LinkToBook), lnkNumero is its caption:
''' clicking it opens that book's document (the number in the editor) as a child book, and a
''' document accepted there is saved and its number written into the editor.
''' </summary>
Public Class CTRL_NUMERO
    Inherits CTRL_BASE

    ''' <summary>Always created (CTRL_FIELDBASE reads it); a child control only when the field links.</summary>
    Public lnkNumero As LinkLabel

    Public Sub New(field As BL.CLS_Template_Fields, docUI As CLS_Book_Document)
        MyBase.New(field, docUI, False)
        lnkNumero = New LinkLabel With {
            .Name = "lnkNumero",
            .Text = If(field IsNot Nothing, field.Description, ""),
            .AutoSize = True,
            .TabStop = False
        }
        If field IsNot Nothing AndAlso field.LinkToBook > 0 Then
            Controls.Add(lnkNumero)
            AddHandler lnkNumero.LinkClicked, AddressOf lnkNumero_LinkClicked
        End If
        CtrlBaseLoad()
        Dim tb As TextBox = InnerTextBox()
        If tb IsNot Nothing Then tb.TextAlign = HorizontalAlignment.Right
    End Sub

    ''' <summary>Forgets the linked document (ClearLinkReferences).</summary>
    Public Sub ClearLink()
        lnkNumero.Tag = Nothing
        lnkNumero.Text = Field.Description
        ClearValue()
    End Sub

    Private Sub lnkNumero_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        Try
            Dim docNum As Integer = 0
            Dim v As Object = Editor.EditValue
            If v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso IsNumeric(v) Then docNum = CInt(v)

            Using frm As New Form With {
                .Text = Field.Description,
                .StartPosition = FormStartPosition.CenterParent,
                .Size = New Size(900, 600)
            }
                Dim cap As New CTRL_BookCapture With {.Dock = DockStyle.Fill}
                cap.BookId = Field.LinkToBook
                cap.DocumentNumber = docNum
                cap.BookParent = If(Book IsNot Nothing, Book.Id, 0)
                cap.FormParent = frm
                cap.[ReadOnly] = Editor.Properties.ReadOnly

                Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 34}
                Dim btnCancel As New Button With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel}
                Dim btnOk As New Button With {.Text = "Aceptar", .Enabled = Not cap.[ReadOnly]}
                AddHandler btnOk.Click, Sub() cap.SaveBarButtonItem.PerformClick()
                buttons.Controls.Add(btnCancel)
                buttons.Controls.Add(btnOk)
                frm.Controls.Add(cap)
                frm.Controls.Add(buttons)
                frm.CancelButton = btnCancel
                AddHandler frm.Shown, Sub() cap.LoadData()

                If frm.ShowDialog(FindFormOrOwner()) <> DialogResult.OK OrElse Not cap.SavedDocument Then Exit Sub

                ' A child book does not save itself: its accepted document is saved here when it passed the checks.
                Dim saved As Integer = cap.SaveAcceptedChildDocument()
                If saved > 0 Then
                    Editor.EditValue = CDbl(saved)
                    lnkNumero.Tag = saved
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show(String.Format("lnkNumero_LinkClicked: {0}", ex.Message), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Function FindFormOrOwner() As IWin32Window
        Dim f As Form = Editor.FindForm()
        If f Is Nothing Then f = lnkNumero.FindForm()
        Return f
    End Function

End Class

''' <summary>A file field: the path in a text editor and a "..." button that browses for it.</summary>
Public Class CTRL_FILE
    Inherits CTRL_BASE

    Private ReadOnly btnBrowse As Button

    Public Sub New(field As BL.CLS_Template_Fields, docUI As CLS_Book_Document)
        MyBase.New(field, docUI)
        ' The button lives inside the editor, so it follows the editor into the visible layout.
        btnBrowse = New Button With {.Name = "btnBrowse", .Text = "...", .Width = 26, .Dock = DockStyle.Right, .TabStop = False}
        Editor.Controls.Add(btnBrowse)
        btnBrowse.Enabled = Not Editor.Properties.ReadOnly
        AddHandler btnBrowse.Click, AddressOf btnBrowse_Click
    End Sub

    Public Overrides Sub SetReadOnly(value As Boolean)
        MyBase.SetReadOnly(value)
        btnBrowse.Enabled = Not value
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs)
        If Editor.Properties.ReadOnly Then Exit Sub
        Using dlg As New OpenFileDialog With {.Title = Field.Description, .CheckFileExists = True}
            Dim current As String = If(Editor.EditValue Is Nothing OrElse IsDBNull(Editor.EditValue), "", CStr(Editor.EditValue))
            If current <> "" Then
                Try
                    dlg.InitialDirectory = IO.Path.GetDirectoryName(current)
                    dlg.FileName = IO.Path.GetFileName(current)
                Catch
                End Try
            End If
            If dlg.ShowDialog(Editor.FindForm()) = DialogResult.OK Then Editor.EditValue = dlg.FileName
        End Using
    End Sub

End Class
