Imports System.Globalization
Imports BL = LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports EO = LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports MsgArgs = LORVAVEX.PROCNASA.EventArguments.CLS_MessageEventArgs

''' <summary>
''' A header field: its caption label and its editor, bound to the field's column of the header
''' table. CTRL_FIELDBASE moves the editor into the visible layout; this control then only stays
''' listed in the document's HeaderPanel.
''' </summary>
Public Class CTRL_BASE
    Inherits DevExpress.XtraEditors.XtraUserControl

    ''' <summary>
    ''' Both events are raised together, with the same field description, each time the editor gains
    ''' focus.
    ''' </summary>
    Public Event My_Message(sender As Object, e As MsgArgs)
    Public Event My_TextMessaging(sender As Object, e As MsgArgs)

    Public Property Field As BL.CLS_Template_Fields
    Public Property Editor As DevExpress.XtraEditors.BaseEdit
    Public Property lblFieldDescription As Label
    Public Property Book As EO.CLS_BookInfo
    Public Property DocumentUI As CLS_Book_Document

    ''' <summary>
    ''' m_Loaded makes CtrlBaseLoad run only once, and m_BoundTable lets BindTable skip a second
    ''' binding to the same table.
    ''' </summary>
    Private m_Loaded As Boolean
    Private m_BoundTable As DataTable

    ''' <summary>Creates the caption and editor unless load is False (the subclass then calls CtrlBaseLoad).</summary>
    Public Sub New(field As BL.CLS_Template_Fields, docUI As CLS_Book_Document, Optional load As Boolean = True)
        Me.Field = field
        Me.DocumentUI = docUI
        If field IsNot Nothing Then Me.Name = field.FieldName & "Control"
        ' The document receives this control before its caption and editor exist when load is
        ' False.
        If docUI IsNot Nothing Then docUI.RegisterControl(Me)
        ' A subclass that passes False can prepare its own state before CtrlBaseLoad runs; the
        ' subclasses in this file all pass the default True.
        If load Then CtrlBaseLoad()
    End Sub

    ''' <summary>The editor this field type uses.</summary>
    Protected Overridable Function CreateEditor() As DevExpress.XtraEditors.BaseEdit
        Return New DevExpress.XtraEditors.TextEdit
    End Function

    ''' <summary>Creates and sets up the caption and the editor. Runs once; later calls do nothing.</summary>
    Public Overridable Sub CtrlBaseLoad()
        If m_Loaded Then Exit Sub
        ' The flag is set first, so BindTable's call to CtrlBaseLoad never builds a second caption
        ' and editor.
        m_Loaded = True

        lblFieldDescription = New Label With {
            .Name = "lblFieldDescription",
            .Text = If(Field IsNot Nothing, Field.Description, ""),
            .AutoSize = True,
            .Dock = DockStyle.Left,
            .TextAlign = ContentAlignment.MiddleLeft
        }

        ' CreateEditor is overridable and runs from the base constructor after Field is set;
        ' CTRL_CheckBox relies on this to take its caption from Field.
        Editor = CreateEditor()
        Editor.Name = "edt" & If(Field IsNot Nothing, Field.FieldName, "")
        Editor.Dock = DockStyle.Fill
        If Field IsNot Nothing Then
            Editor.Properties.ReadOnly = Field.isReadOnly
            Editor.TabIndex = Field.TabIndex
            ' This must follow CreateEditor, because SetMaxLength looks inside the editor's child
            ' controls.
            If Field.Length > 0 Then SetMaxLength(Field.Length)
            ' Negative coordinates clamp to 0, and the width is at least 100; for example, Coord_X
            ' -5 and Width 40 give x 0 and width 100. The height is 60 for multi-line fields and
            ' 20 otherwise.
            Me.Location = New Point(Math.Max(0, Field.Coord_X), Math.Max(0, Field.Coord_Y))
            Me.Size = New Size(Math.Max(100, Field.Width), If(Field.MultiLine, 60, 20))
        End If

        ' The Fill editor is added before the Left-docked label, so the label takes the left edge
        ' and the editor fills the rest; in the other order the editor would cover the label.
        Controls.Add(Editor)
        Controls.Add(lblFieldDescription)

        AddHandler Editor.Enter, Sub()
                                     Dim text = If(Field IsNot Nothing, Field.Description, "")
                                     RaiseEvent My_Message(Me, New MsgArgs(text))
                                     RaiseEvent My_TextMessaging(Me, New MsgArgs(text))
                                 End Sub
        ' The document's Recalculate runs each time the editor loses focus.
        AddHandler Editor.Leave, Sub() CLS_Book_Document.Recalculate(DocumentUI)
    End Sub

    ''' <summary>Text fields limit their length through the editor's inner text box.</summary>
    Protected Sub SetMaxLength(length As Integer)
        Dim kind As String = Field.FieldType.Trim.ToUpper
        ' Only TEXTO, CLAVE and ARCHIVO fields get a limit; a NUMERO field with Length 10, for
        ' example, is not limited.
        If kind <> "TEXTO" AndAlso kind <> "CLAVE" AndAlso kind <> "ARCHIVO" Then Exit Sub
        Dim tb As TextBox = InnerTextBox()
        If tb IsNot Nothing Then tb.MaxLength = length
    End Sub

    ''' <summary>The text box inside the editor (the stand-in's editors host one), or Nothing.</summary>
    Protected Function InnerTextBox() As TextBox
        If Editor Is Nothing Then Return Nothing
        ' Only direct children are searched, and the first TextBox found is used; if the editor
        ' has none, the length stays unlimited.
        For Each c As Control In Editor.Controls
            If TypeOf c Is TextBox Then Return CType(c, TextBox)
        Next
        Return Nothing
    End Function

    ''' <summary>Binds the editor's EditValue to the field's column of the table, once.</summary>
    Public Sub BindTable(dt As DataTable)
        ' Loading first ensures Editor exists even when the control was built with load False.
        CtrlBaseLoad()
        If dt Is Nothing OrElse Field Is Nothing OrElse Not dt.Columns.Contains(Field.FieldName) Then Exit Sub
        ' Binding the same table again is skipped; a different table replaces the old binding,
        ' because DataBindings is cleared before adding the new one.
        If m_BoundTable Is dt Then Exit Sub
        Editor.DataBindings.Clear()
        Dim colType As Type = dt.Columns(Field.FieldName).DataType
        ' Formatting is enabled so the Format and Parse handlers run, and OnPropertyChanged writes
        ' each change to the row at once instead of waiting for validation.
        Dim b As Binding = Editor.DataBindings.Add("EditValue", dt, Field.FieldName, True, DataSourceUpdateMode.OnPropertyChanged)
        AddHandler b.Format, Sub(s, e) e.Value = FormatValue(e.Value)
        AddHandler b.Parse, Sub(s, e) e.Value = ParseValue(e.Value, colType)
        m_BoundTable = dt
        ' The first table bound by any header field becomes the document's HeaderTable if it has
        ' none yet.
        If DocumentUI IsNot Nothing AndAlso DocumentUI.HeaderTable Is Nothing Then DocumentUI.HeaderTable = dt
        ' A hidden field's editor never reaches a form, so it gets its own binding context.
        If Field.Hide AndAlso Editor.FindForm() Is Nothing Then Editor.BindingContext = New BindingContext
    End Sub

    ''' <summary>Shows the column's current value again (after code changed the row).</summary>
    Public Sub RefreshValue()
        If Editor Is Nothing Then Exit Sub
        For Each b As Binding In Editor.DataBindings
            Try
                ' ReadValue reloads EditValue from the row; a failed conversion is traced, and the
                ' remaining bindings are still refreshed.
                b.ReadValue()
            Catch ex As Exception
                Trace.WriteLine("RefreshValue: " & ex.Message)
            End Try
        Next
    End Sub

    ''' <summary>Column value to editor value.</summary>
    Protected Overridable Function FormatValue(value As Object) As Object
        Return value
    End Function

    ''' <summary>Editor value to column value: blanks become DBNull, the rest the column's type.</summary>
    Protected Overridable Function ParseValue(value As Object, colType As Type) As Object
        If value Is Nothing OrElse IsDBNull(value) Then Return DBNull.Value
        If TypeOf value Is String AndAlso CStr(value).Trim = "" Then
            Return If(colType Is GetType(String), CObj(""), DBNull.Value)
        End If
        ' A value already of the column's type is stored unchanged.
        If colType.IsInstanceOfType(value) Then Return value
        Try
            If colType Is GetType(String) Then Return Convert.ToString(value, CultureInfo.CurrentCulture)
            If TypeOf value Is String AndAlso (colType Is GetType(Double) OrElse colType Is GetType(Decimal) OrElse colType Is GetType(Single)) Then
                Dim d As Double
                ' The current culture is tried before the invariant one; for example, in a culture
                ' with a decimal comma, "2,5" is read as 2.5. Text that neither culture accepts
                ' becomes DBNull.
                If Double.TryParse(CStr(value), NumberStyles.Any, CultureInfo.CurrentCulture, d) OrElse
                   Double.TryParse(CStr(value), NumberStyles.Any, CultureInfo.InvariantCulture, d) Then
                    Return Convert.ChangeType(d, colType)
                End If
                Return DBNull.Value
            End If
            If colType Is GetType(Boolean) AndAlso TypeOf value Is String Then
                Return IsYes(value)
            End If
            ' Any failed conversion lands in the Catch below, so a bad entry clears the column to
            ' DBNull instead of raising a binding error.
            Return Convert.ChangeType(value, colType, CultureInfo.CurrentCulture)
        Catch
            Return DBNull.Value
        End Try
    End Function

    Friend Shared Function IsYes(value As Object) As Boolean
        ' The trimmed, upper-cased text is wrapped in bars and must match a whole entry, so " si "
        ' and "True" count as yes, while "NO", "0" or a partial word such as "ES" do not.
        Return "|1|S|SI|Y|YES|TRUE|V|".Contains("|" & value.ToString.Trim.ToUpperInvariant & "|")
    End Function

    ''' <summary>Empties the editor (ClearControls); a check box is unchecked.</summary>
    Public Sub ClearValue()
        If Editor Is Nothing Then Exit Sub
        Try
            ' A check edit gets False rather than Nothing, so it shows as unchecked.
            Editor.EditValue = If(TypeOf Editor Is DevExpress.XtraEditors.CheckEdit, CObj(False), Nothing)
        Catch ex As Exception
            Trace.WriteLine("ClearValue: " & ex.Message)
        End Try
    End Sub

    Public Overridable Sub SetReadOnly(value As Boolean)
        If Editor IsNot Nothing Then Editor.Properties.ReadOnly = value
    End Sub

End Class

''' <summary>
''' CTRL_CLAVE and CTRL_TEXTO keep the base TextEdit; SetMaxLength applies their field's Length
''' because their types are CLAVE and TEXTO.
''' </summary>
Public Class CTRL_CLAVE
    Inherits CTRL_BASE

    Public Sub New(field As BL.CLS_Template_Fields, docUI As CLS_Book_Document)
        MyBase.New(field, docUI)
    End Sub
End Class

Public Class CTRL_TEXTO
    Inherits CTRL_BASE

    Public Sub New(field As BL.CLS_Template_Fields, docUI As CLS_Book_Document)
        MyBase.New(field, docUI)
    End Sub
End Class

Public Class CTRL_MEMO
    Inherits CTRL_BASE

    Public Sub New(field As BL.CLS_Template_Fields, docUI As CLS_Book_Document)
        MyBase.New(field, docUI)
    End Sub

    Protected Overrides Function CreateEditor() As DevExpress.XtraEditors.BaseEdit
        Return New DevExpress.XtraEditors.MemoEdit
    End Function
End Class

Public Class CTRL_FECHA
    Inherits CTRL_BASE

    Public Sub New(field As BL.CLS_Template_Fields, docUI As CLS_Book_Document)
        MyBase.New(field, docUI)
    End Sub

    ''' <summary>
    ''' A DateEdit works with Date values, which is why FormatValue turns stored text into a Date.
    ''' </summary>
    Protected Overrides Function CreateEditor() As DevExpress.XtraEditors.BaseEdit
        Return New DevExpress.XtraEditors.DateEdit
    End Function

    Protected Overrides Function ParseValue(value As Object, colType As Type) As Object
        ' A date kept in a text column is stored as yyyy-MM-dd.
        If colType Is GetType(String) AndAlso TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        Return MyBase.ParseValue(value, colType)
    End Function

    Protected Overrides Function FormatValue(value As Object) As Object
        If TypeOf value Is String Then
            Dim d As Date
            ' Text is read as an invariant-culture date, so the yyyy-MM-dd text that ParseValue
            ' writes reads back as a Date; text that does not parse shows as empty.
            If Date.TryParse(CStr(value), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            Return DBNull.Value
        End If
        Return value
    End Function
End Class

Public Class CTRL_CheckBox
    Inherits CTRL_BASE

    Public Sub New(field As BL.CLS_Template_Fields, docUI As CLS_Book_Document)
        MyBase.New(field, docUI)
    End Sub

    Protected Overrides Function CreateEditor() As DevExpress.XtraEditors.BaseEdit
        Dim chk As New DevExpress.XtraEditors.CheckEdit
        chk.Text = If(Field IsNot Nothing, Field.Description, "")
        Return chk
    End Function

    Protected Overrides Function FormatValue(value As Object) As Object
        ' A missing value shows as unchecked; numbers are checked when non-zero (0 is unchecked, 2
        ' is checked), and any other text goes through IsYes.
        If value Is Nothing OrElse IsDBNull(value) Then Return False
        If TypeOf value Is Boolean Then Return value
        If IsNumeric(value) Then Return CDbl(value) <> 0
        Return IsYes(value)
    End Function

    Protected Overrides Function ParseValue(value As Object, colType As Type) As Object
        If value Is Nothing OrElse IsDBNull(value) Then value = False
        ' In a text column, checked is stored as "S" and unchecked as "N", which FormatValue reads
        ' back through IsYes as True and False.
        If colType Is GetType(String) Then Return If(CBool(value), "S", "N")
        Return MyBase.ParseValue(value, colType)
    End Function
End Class
