' Builds the capture screen's controls at run time from the template in m_Template.
' CreateComplementaryControls creates the shared CLS_Book_Document in objDocumentUI, then places
' the template's extra grids and labels. CreateControls_ reads header ("E") and detail ("D") field
' definitions and creates one editor per header field bound to m_BookDoc.dtEnc. It also sets up
' the detail grid on dtDet and a totals grid whose columns line up with it. Only
' CreateComplementaryControls assigns objDocumentUI, which every editor and the detail grid
' receive, so it must run first. LoadComplementaryControls turns one page's label definitions into
' layout items on a snapped grid.
Partial Public Class CTRL_BookCapture
    Inherits DevExpress.XtraEditors.XtraUserControl

#Region "Campos"

#End Region

#Region "Métodos"

    ''' <summary>
    ''' Permite crear controles complementarios
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub CreateComplementaryControls()
        ' Every failure, including a missing template, ends in a message box and is not passed on,
        ' so a caller cannot tell whether the controls were created.
        Try
            SetProgramMessage("Creando los campos complementarios...")

            If Me.tbcEncabezado IsNot Nothing Then
                ' The document object is built with the same arguments on both branches. It is
                ' kept in objDocumentUI and handed to each complementary grid here and to each
                ' field editor in CreateControls_.
                Me.objDocumentUI = New CLS_Book_Document(Me.txtNumDoc, HeaderControls, Me.dgvDetail, Me.dgvSummatories, Nothing, Me.lblDocumentInformation)
            Else
                Me.objDocumentUI = New CLS_Book_Document(Me.txtNumDoc, HeaderControls, Me.dgvDetail, Me.dgvSummatories, Nothing, Me.lblDocumentInformation)
            End If

            ' With no template nothing can be placed, so the Else branch throws and the Catch
            ' below reports it as an error message.
            If Me.m_Template IsNot Nothing Then
                Dim objTemplateControlInfo As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_ComplementaryTemplateControls
                Dim objBook As New CoreFoundation.eBook.BusinessLayer.CLS_Book

                ' Complementary controls are created only when the book named by a new
                ' CLS_ComplementaryTemplateControls instance exists. Otherwise the method ends
                ' quietly once the document object is built.
                If objBook.ChkifBookExists(objTemplateControlInfo.BookName) Then
                    Dim cctcLst As List(Of CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ComplementaryTemplateControlInfo) = Me.m_Template.ComplementaryControls

                    ' A null or empty list of complementary definitions creates nothing. Null
                    ' entries inside the list are skipped one by one.
                    If cctcLst IsNot Nothing AndAlso cctcLst.Count > 0 Then
                        For Each CCTC As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ComplementaryTemplateControlInfo In cctcLst
                            If CCTC IsNot Nothing Then

                                With CCTC
                                    ' Only the DataGridView and Label control types are handled
                                    ' here. Definitions of any other type are passed over without
                                    ' error.
                                    Select Case .ControlType
                                        Case CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ComplementaryTemplateControlInfo.eTemplateComplementaryControlTypes.DataGridView
                                            ' A complementary grid fills its whole tab page and
                                            ' shares objDocumentUI. If PageIndex is not a valid
                                            ' page of tbcEncabezado, the Item lookup throws and
                                            ' the loop stops at the Catch, so the remaining
                                            ' definitions are not created.
                                            Dim complementaryControl As New CTRL_ComplementaryDataGridView(CCTC)
                                            complementaryControl.Dock = DockStyle.Fill
                                            complementaryControl.DocumentUI = objDocumentUI
                                            Me.tbcEncabezado.TabPages.Item(CCTC.PageIndex).Controls.Add(complementaryControl)

                                        Case CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ComplementaryTemplateControlInfo.eTemplateComplementaryControlTypes.Label
                                            ' Labels keep the template's exact size and
                                            ' coordinates here, unlike LoadComplementaryControls,
                                            ' which snaps their position to a grid.
                                            Dim complementaryControl As New Controls.CTRL_ComplementaryLabelXtraUserControl With {
                                                .ControlConfig = CCTC,
                                                .Height = CCTC.Height,
                                                .Width = CCTC.Width
                                            }
                                            complementaryControl.Location = New System.Drawing.Point(CCTC.CoordX, CCTC.CoordY)
                                            ' With no tab control, labels go onto
                                            ' GeneralLayoutControl, and their PageIndex is
                                            ' ignored.
                                            If Me.tbcEncabezado IsNot Nothing Then
                                                Me.tbcEncabezado.TabPages.Item(CCTC.PageIndex).Controls.Add(complementaryControl)
                                            Else
                                                Me.GeneralLayoutControl.Controls.Add(complementaryControl)
                                            End If

                                    End Select
                                End With

                            End If
                        Next
                    End If
                End If
            Else
                Throw New Exception("No fue posible cargar la configuración de la plantilla.")
            End If

        Catch ex As Exception
            ' The error is shown with a fixed code and the method name so it can be told apart
            ' from the CreateControls_ error box.
            MessageBox.Show(String.Format("EC110013.CreateComplementaryControls: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Retorna una colección de elementos de tipo SimpleLabelItem
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function LoadComplementaryControls(ByVal PageIndex As Integer) As List(Of DevExpress.XtraLayout.BaseLayoutItem)
        ' X positions are snapped to multiples of GRID_SIZE and Y positions to multiples of
        ' MARGIN, as computed below.
        Const GRID_SIZE As Integer = 100
        Const MARGIN As Integer = 10

        Dim result As New List(Of DevExpress.XtraLayout.BaseLayoutItem)
        Try

            ' The result is an empty list when the template has no complementary definitions, or
            ' none of them match the page.
            If Me.m_Template.ComplementaryControls IsNot Nothing AndAlso Me.m_Template.ComplementaryControls.Count > 0 Then
                For Each ctci As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ComplementaryTemplateControlInfo In Me.m_Template.ComplementaryControls
                    ' Only definitions for the requested page are converted. Each page needs its
                    ' own call.
                    If ctci.PageIndex = PageIndex Then
                        With ctci
                            Select Case .ControlType
                                Case CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ComplementaryTemplateControlInfo.eTemplateComplementaryControlTypes.Label
                                    Dim labelItem As New DevExpress.XtraLayout.SimpleLabelItem
                                    With labelItem
                                        .Text = ctci.Caption
                                        ' The item name joins the definition's Name and Id, so
                                        ' "lblTotal" with Id 7 gives "lblTotal7". This keeps items
                                        ' apart when two definitions share a Name but differ in
                                        ' Id.
                                        .Name = String.Concat(ctci.Name, CStr(ctci.Id))
                                        .TextAlignMode = DevExpress.XtraLayout.TextAlignModeItem.CustomSize
                                        ' Math.Round uses round-half-to-even here, so CoordX 149
                                        ' gives 1.49, then 1, then 100. CoordX 250 gives 2.5,
                                        ' which rounds to 2 and so 200, while 350 gives 3.5, then
                                        ' 4, then 400.
                                        .X = CInt((Math.Round((CDbl(ctci.CoordX) / CDbl(GRID_SIZE)))) * GRID_SIZE)
                                        ' Y is rounded to the nearest 10 the same way: CoordY 37
                                        ' gives 3.7, then 4, then 40, and CoordY 25 gives 2.5,
                                        ' which rounds to 2 and so 20.
                                        .Y = CInt((Math.Round((CDbl(ctci.CoordY) / CDbl(MARGIN)))) * MARGIN)
                                    End With
                                    result.Add(labelItem)

                                Case CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_ComplementaryTemplateControlInfo.eTemplateComplementaryControlTypes.DataGridView

                            End Select
                        End With
                    End If
                Next
            End If

            Return result

        Catch ex As Exception
            ' Any error is thrown again as a plain Exception that keeps only the message, prefixed
            ' with the method name. The original exception type does not reach the caller.
            Throw New Exception(String.Format("LoadComplementaryControls: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Crea controles en tiempo de ejecución
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub CreateControls_()
        Try
            Dim Fields As CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection = Me.m_Template.Fields

            SetProgramMessage("Obteniendo la configuración de campos de encabezado...")
            ' Header fields are fetched only when HeaderFields is still Nothing, so values already
            ' assigned are reused. Detail fields are always read again.
            If Me.HeaderFields Is Nothing Then
                Me.HeaderFields = CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection.getTemplateFields(Me.m_TemplateId, "E")
            End If
            ' Four PerformStep calls advance the progress display: after the header fetch, the
            ' detail fetch, the header editors and the detail grid setup.
            PerformStep()

            SetProgramMessage("Obteniendo la configuración de campos de detalle...")
            Me.FieldsDET = CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection.getTemplateFields(Me.m_TemplateId, "D")
            PerformStep()

            SetProgramMessage("Ordenando los campos para captura...")
            ' The sorted collections replace the originals, so editors below are created in the
            ' order SortFieldsByTabIndex returns.
            Me.HeaderFields = CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection.SortFieldsByTabIndex(Me.HeaderFields)
            Me.FieldsDET = CoreFoundation.eBook.BusinessLayer.CLS_Template_Field_Collection.SortFieldsByTabIndex(Me.FieldsDET)

            SetProgramMessage("Cargando campos de Encabezado...")
            If Me.HeaderFields IsNot Nothing AndAlso Me.HeaderFields.Count > 0 Then
                For Each fld As CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields In Me.HeaderFields
                    ' A field with no matching column in dtEnc gets no editor, so BindTable is
                    ' only ever called for columns that exist.
                    If fld IsNot Nothing AndAlso Me.m_BookDoc.dtEnc.Columns.Contains(fld.FieldName) Then
                        ' Type names are trimmed and uppercased, so " texto" matches "TEXTO". An
                        ' unrecognised type creates no editor, and TEXTO picks a memo or a
                        ' single-line editor from MultiLine.
                        Select Case fld.FieldType.Trim.ToUpper
                            Case "ARCHIVO"
                                Dim fieldControl As New CTRL_FILE(fld, Me.objDocumentUI)
                                With fieldControl
                                    .Book = Me.m_objBook

                                    ' Each editor is added to page 0, removed, then added to its
                                    ' own page. A PageIndex at or above the page count leaves the
                                    ' editor with no parent, though it is still subscribed and
                                    ' bound. A negative PageIndex makes the Item lookup throw.
                                    If Me.tbcEncabezado IsNot Nothing Then
                                        If fld.PageIndex < Me.tbcEncabezado.TabPages.Count Then
                                            Me.tbcEncabezado.TabPages.Item(0).Controls.Add(fieldControl)
                                            Me.tbcEncabezado.TabPages.Item(0).Controls.Remove(fieldControl)
                                            Me.tbcEncabezado.TabPages.Item(fld.PageIndex).Controls.Add(fieldControl)
                                        End If
                                    Else
                                        Me.GeneralLayoutControl.Controls.Add(fieldControl)
                                    End If

                                    ' Both message events go to ControlMessaging for ARCHIVO and
                                    ' TEXTO editors. FECHA, CLAVE, NUMERO and SINO editors
                                    ' subscribe only to My_Message.
                                    AddHandler fieldControl.My_Message, AddressOf Me.ControlMessaging
                                    AddHandler fieldControl.My_TextMessaging, AddressOf Me.ControlMessaging

                                    ' Binding to dtEnc is the last step for each editor, after its
                                    ' parent and handlers are set. The same order is used in every
                                    ' branch below.
                                    .BindTable(Me.m_BookDoc.dtEnc)
                                End With
                            Case "TEXTO"
                                If fld.MultiLine Then
                                    Dim fieldControl As New CTRL_MEMO(fld, Me.objDocumentUI)
                                    With fieldControl
                                        .Book = Me.m_objBook

                                        If Me.tbcEncabezado IsNot Nothing Then
                                            If fld.PageIndex < Me.tbcEncabezado.TabPages.Count Then
                                                Me.tbcEncabezado.TabPages.Item(0).Controls.Add(fieldControl)
                                                Me.tbcEncabezado.TabPages.Item(0).Controls.Remove(fieldControl)
                                                Me.tbcEncabezado.TabPages.Item(fld.PageIndex).Controls.Add(fieldControl)
                                            End If
                                        Else
                                            Me.GeneralLayoutControl.Controls.Add(fieldControl)
                                        End If

                                        AddHandler fieldControl.My_Message, AddressOf Me.ControlMessaging
                                        AddHandler fieldControl.My_TextMessaging, AddressOf Me.ControlMessaging

                                        .BindTable(Me.m_BookDoc.dtEnc)
                                    End With
                                Else
                                    Dim fieldControl As New CTRL_TEXTO(fld, Me.objDocumentUI)
                                    With fieldControl
                                        .Book = Me.m_objBook

                                        If Me.tbcEncabezado IsNot Nothing Then
                                            If fld.PageIndex < Me.tbcEncabezado.TabPages.Count Then
                                                Me.tbcEncabezado.TabPages.Item(0).Controls.Add(fieldControl)
                                                Me.tbcEncabezado.TabPages.Item(0).Controls.Remove(fieldControl)
                                                Me.tbcEncabezado.TabPages.Item(fld.PageIndex).Controls.Add(fieldControl)
                                            End If
                                        Else
                                            Me.GeneralLayoutControl.Controls.Add(fieldControl)
                                        End If

                                        AddHandler fieldControl.My_Message, AddressOf ControlMessaging
                                        AddHandler fieldControl.My_TextMessaging, AddressOf Me.ControlMessaging

                                        .BindTable(Me.m_BookDoc.dtEnc)
                                    End With
                                End If
                            Case "FECHA"
                                Dim fieldControl As New CTRL_FECHA(fld, Me.objDocumentUI)
                                With fieldControl
                                    .Book = Me.m_objBook

                                    If Me.tbcEncabezado IsNot Nothing Then
                                        If fld.PageIndex < Me.tbcEncabezado.TabPages.Count Then
                                            Me.tbcEncabezado.TabPages.Item(0).Controls.Add(fieldControl)
                                            Me.tbcEncabezado.TabPages.Item(0).Controls.Remove(fieldControl)
                                            Me.tbcEncabezado.TabPages.Item(fld.PageIndex).Controls.Add(fieldControl)
                                        End If
                                    Else
                                        Me.GeneralLayoutControl.Controls.Add(fieldControl)
                                    End If

                                    AddHandler fieldControl.My_Message, AddressOf ControlMessaging

                                    .BindTable(Me.m_BookDoc.dtEnc)
                                End With
                            Case "CLAVE"
                                Dim fieldControl As New CTRL_CLAVE(fld, Me.objDocumentUI)
                                With fieldControl
                                    .Book = Me.m_objBook

                                    If Me.tbcEncabezado IsNot Nothing Then
                                        If fld.PageIndex < Me.tbcEncabezado.TabPages.Count Then
                                            Me.tbcEncabezado.TabPages.Item(0).Controls.Add(fieldControl)
                                            Me.tbcEncabezado.TabPages.Item(0).Controls.Remove(fieldControl)
                                            Me.tbcEncabezado.TabPages.Item(fld.PageIndex).Controls.Add(fieldControl)
                                        End If
                                    Else
                                        Me.GeneralLayoutControl.Controls.Add(fieldControl)
                                    End If

                                    AddHandler fieldControl.My_Message, AddressOf Me.ControlMessaging

                                    .BindTable(Me.m_BookDoc.dtEnc)
                                End With
                            Case "NUMERO"
                                Dim fieldControl As New CTRL_NUMERO(fld, Me.objDocumentUI)
                                With fieldControl
                                    .Book = Me.m_objBook

                                    If Me.tbcEncabezado IsNot Nothing Then
                                        If fld.PageIndex < Me.tbcEncabezado.TabPages.Count Then
                                            Me.tbcEncabezado.TabPages.Item(0).Controls.Add(fieldControl)
                                            Me.tbcEncabezado.TabPages.Item(0).Controls.Remove(fieldControl)
                                            Me.tbcEncabezado.TabPages.Item(fld.PageIndex).Controls.Add(fieldControl)
                                        End If
                                    Else
                                        Me.GeneralLayoutControl.Controls.Add(fieldControl)
                                    End If

                                    AddHandler fieldControl.My_Message, AddressOf Me.ControlMessaging

                                    .BindTable(Me.m_BookDoc.dtEnc)
                                End With
                            Case "SINO"
                                Dim fieldControl As New CTRL_CheckBox(fld, Me.objDocumentUI)
                                With fieldControl
                                    .Book = Me.m_objBook

                                    If Me.tbcEncabezado IsNot Nothing Then
                                        If fld.PageIndex < Me.tbcEncabezado.TabPages.Count Then
                                            Me.tbcEncabezado.TabPages.Item(0).Controls.Add(fieldControl)
                                            Me.tbcEncabezado.TabPages.Item(0).Controls.Remove(fieldControl)
                                            Me.tbcEncabezado.TabPages.Item(fld.PageIndex).Controls.Add(fieldControl)
                                        End If
                                    Else
                                        Me.GeneralLayoutControl.Controls.Add(fieldControl)
                                    End If

                                    AddHandler fieldControl.My_Message, AddressOf Me.ControlMessaging
                                    .BindTable(Me.m_BookDoc.dtEnc)
                                End With
                        End Select
                    End If
                Next
            End If

            PerformStep()

            SetProgramMessage("Cargando campos de Detalle...")
            ' With no detail fields, neither the detail grid nor the totals grid is set up, and
            ' the totals grid keeps whatever visibility it already had.
            If Me.FieldsDET IsNot Nothing AndAlso Me.FieldsDET.Count > 0 Then
                With Me.dgvDetail
                    ' The grid's fields, document object and book id are all assigned before
                    ' LoadColumns is called with dtDet.
                    .Fields = Me.FieldsDET
                    .DocumentUI = Me.objDocumentUI
                    .BookId = Me.m_objBook.Id
                    .LoadColumns(Me.m_BookDoc.dtDet)
                End With

                ' Detail grid messages use the same ControlMessaging handler as the header
                ' editors.
                AddHandler Me.dgvDetail.MyControlMessaging, AddressOf Me.ControlMessaging

                With Me.dgvSummatories
                    Dim ColumnVisibility As Boolean = False
                    ' The totals grid gets one column per detail grid column except IDDET, matched
                    ' case-insensitively after trimming, so its columns line up under the detail
                    ' columns.
                    For Each dc As DataGridViewColumn In Me.dgvDetail.Columns
                        If dc.DataPropertyName.Trim.ToUpper <> "IDDET" Then
                            Dim dgvtb As New DataGridViewTextBoxColumn
                            ' Only columns whose exact type is CLS_FieldTextBoxColumn are checked,
                            ' so subclasses count as non-totals. For columns IdDet, Cantidad
                            ' (NUMERO, totalizable) and Descripcion, the totals grid gets headers
                            ' "Cantidad" and "".
                            If GetType(CLS_FieldTextBoxColumn).Equals(dc.GetType) Then
                                If CType(dc, CLS_FieldTextBoxColumn).Field.FieldType.Trim.ToUpper = "NUMERO" AndAlso CType(dc, CLS_FieldTextBoxColumn).Field.isTotalizable Then
                                    dgvtb.HeaderText = dc.HeaderText
                                    ColumnVisibility = True
                                Else
                                    dgvtb.HeaderText = ""
                                End If
                            Else
                                dgvtb.HeaderText = ""
                            End If
                            ' Visibility, format, bound property and width are copied so each
                            ' totals cell sits under, and is formatted like, its detail column.
                            dgvtb.Visible = dc.Visible
                            dgvtb.DefaultCellStyle.Format = dc.DefaultCellStyle.Format
                            dgvtb.DataPropertyName = dc.DataPropertyName
                            dgvtb.Width = dc.Width
                            .Columns.Add(dgvtb)
                        End If
                    Next

                    ' The totals grid is shown only if at least one totalizable NUMERO column was
                    ' found.
                    .Visible = ColumnVisibility
                End With
            End If

            PerformStep()

            ' Import from Excel is always turned off here. Export to Excel is turned off only when
            ' the template has no detail fields.
            Me.ImportDetailFromExcelBarButtonItem.Enabled = False
            If Me.FieldsDET IsNot Nothing AndAlso Me.FieldsDET.Count > 0 Then
            Else
                Me.ExportDetailToExcelBarButtonItem.Enabled = False
            End If
        Catch ex As Exception
            ' The message names the method where the exception was raised, taken from TargetSite,
            ' followed by its text.
            MessageBox.Show(String.Format("xEBC110014.CreateControls({0}): {1}", ex.TargetSite.Name, ex.Message), "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub


#End Region

End Class
