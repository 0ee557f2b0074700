' Signs the open eBook document for the current user and provides small UI helpers for the capture
' control. SignDocumment resolves a signing cycle for m_BookId, asking the user to pick one when
' there are several. It then picks the signer group, checks that gUsuario's initials belong to it,
' and refuses a repeat signature. Finally it saves a new record built by CreateFirma. Every
' failure, including the checks' own thrown exceptions, ends in the single Catch as an information
' message box, so callers get no signal that signing did not happen.
Imports MinetraObjects.SDK
Imports DevExpress.XtraEditors
Imports LORVAVEX.PROCNASA


Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects

Partial Public Class CTRL_BookCapture
    Inherits DevExpress.XtraEditors.XtraUserControl

#Region "Attributes"
#End Region

#Region "Private_Properties"
#End Region

#Region "Private_Methods"
    ''' <summary>
    ''' Firmar Documentos del eBook
    ''' </summary>
    ''' <remarks>
    ''' Creada: 21/Noviembre/2013
    ''' Modificada: 21/Noviembre/2013
    ''' </remarks>
    Private Sub SignDocumment()
        Try
            ' The attempt is logged before any check, so the log holds failed and refused attempts
            ' as well.
            BitacoraBAL.PushBitacora(gUsuario.ID, CoreFoundation.Estuder.EntityObjects.CLS_BitacoraInfo.eType.FILE_LINK, String.Format("eBookCaptura: Book [{0}] Intenta firmar el documento [{1}].", m_objBook.Name, txtNumDoc.Text))

            Dim UsuariosBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_UsuariosFirmantesBAL()
            Dim SignCycleBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_CicloDeFirmasBAL()
            Dim CiclosDT As DataTable = SignCycleBAL.GetCiclosByBookId(m_BookId)
            Dim CicloInfo As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_CicloDeFirmasInfo = SignCycleBAL.GetCicloByBookId(m_BookId)
            ' More than one cycle opens a picker, exactly one is used directly, and none or a null
            ' table stops signing; each branch that continues replaces the CicloInfo fetched
            ' above.
            If CiclosDT IsNot Nothing AndAlso CiclosDT.Rows.Count > 1 Then
                Using SelectedSignCycle As New xEBD320010
                    SelectedSignCycle.CicloDataTable = CiclosDT
                    ' Any result other than OK, such as closing the dialog, is treated as no cycle
                    ' chosen.
                    If SelectedSignCycle.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        CicloInfo = SignCycleBAL.GetEntityObject(SelectedSignCycle.CicloId)
                    Else
                        'No se ha elegido un ciclo
                        Throw New Exception("Ciclo de Firmas inválido.")
                    End If
                End Using

            ElseIf CiclosDT IsNot Nothing AndAlso CiclosDT.Rows.Count = 1 Then
                CicloInfo = SignCycleBAL.GetEntityObject(CiclosDT.Rows(0))
            Else
                'No se puede firmar con este Book
                Throw New Exception("No se puede firmar este documento.")
            End If

            Dim SignBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_FirmaDelDocumentoBAL()
            ' CicloInfo is Nothing only if GetEntityObject returned nothing for the chosen id or
            ' row.
            If CicloInfo IsNot Nothing Then
                Dim GruposFirmantesBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_GruposFirmantesBAL()
                Dim GruposFirmantesDT As DataTable = GruposFirmantesBAL.GetEntityObjects(CicloInfo.Id)
                'Ciclo de Firmas Jerarquico
                If CicloInfo.TipodeCiclo = CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_CicloDeFirmasInfo.eTipoDeCiclo.Jerarquico Then
                    Dim ClaveDeGrupo As Integer
                    ' The enum member's name is used as the column, giving a view sort such as
                    ' "OrdenJerarquico ASC", so groups are walked lowest order first.
                    GruposFirmantesDT.DefaultView.Sort = String.Format("{0} ASC", CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_GruposFirmantesInfo.Field.OrdenJerarquico.ToString())

                    ' Picks the first group, in hierarchy order, that is not complete. A group
                    ' whose users or signatures are missing or empty is chosen at once; otherwise
                    ' it is chosen only while it has more users than signatures. Example: group 1
                    ' has 3 users and 3 signatures and is skipped; group 2 has 2 users and 1
                    ' signature and is chosen. If every group is complete, ClaveDeGrupo keeps its
                    ' default of zero.
                    For Each Grupo As DataRowView In GruposFirmantesDT.DefaultView
                        Dim UsuariosDT As DataTable = UsuariosBAL.GetEntityObjects(Grupo.Item("NUM_DOC"))
                        Dim Firmas As DataTable = SignBAL.GetEntityObjectByGroup(Grupo.Item("NUM_DOC"))
                        If UsuariosDT IsNot Nothing AndAlso UsuariosDT.Rows.Count > 0 AndAlso Firmas IsNot Nothing AndAlso Firmas.Rows.Count > 0 Then
                            If UsuariosDT.Rows.Count > Firmas.Rows.Count Then
                                ClaveDeGrupo = Grupo.Item("NUM_DOC")
                                Exit For
                            End If
                        Else
                            ClaveDeGrupo = Grupo.Item("NUM_DOC")
                            Exit For
                        End If
                    Next


                    'Verificar si el usuario esta autorizado para firmar el documento
                    Dim UserList As DataTable = UsuariosBAL.GetEntityObjects(ClaveDeGrupo)
                    If UserList IsNot Nothing AndAlso UserList.Rows.Count > 0 Then
                        ' Membership is matched by initials only, with a filter such as "Iniciales
                        ' = 'ABC'".
                        Dim UserNameList As DataRow() = UserList.Select(String.Format("{0} = '{1}'", CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_UsuariosFirmantesInfo.Field.Iniciales.ToString(), gUsuario.Iniciales))
                        If UserNameList.Length > 0 Then
                            'Puede Firmar
                            Dim Firmas As DataTable = SignBAL.GetEntityObjectByGroup(ClaveDeGrupo)
                            If Firmas IsNot Nothing AndAlso Firmas.Rows.Count > 0 Then
                                ' A repeat is matched on the user's initials and the number read
                                ' from txtNumDoc, as CreateFirma stores it.
                                Dim SignRows() As DataRow = Firmas.Select(String.Format("{0} = '{1}' and {2} = {3}", CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_FirmaDelDocumentoInfo.Field.Iniciales.ToString(), gUsuario.Iniciales, CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_FirmaDelDocumentoInfo.Field.IdDocumento.ToString(), CInt(Val(txtNumDoc.Text))))
                                If SignRows.Length > 0 Then
                                    'El Usuario ya ha firmado este Documento
                                    Throw New Exception("El usuario ya ha firmado este documento")
                                Else
                                    ' The record is built after the duplicate check, so the group
                                    ' saved is the one just checked.
                                    Dim FirmaInfo As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_FirmaDelDocumentoInfo = CreateFirma(ClaveDeGrupo, CicloInfo.Id)
                                    SignBAL.Save(FirmaInfo)
                                End If
                            Else
                                'Crear la firma
                                Dim FirmaInfo As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_FirmaDelDocumentoInfo = CreateFirma(ClaveDeGrupo, CicloInfo.Id)
                                SignBAL.Save(FirmaInfo)
                            End If
                        Else
                            ' el usuario no puede firmar el documento
                            Throw New Exception("No puede firmar este documento.")
                        End If
                    Else
                        'No se puede Firmar
                        Throw New Exception("El usuario no esta autorizado para firmar este documento")
                    End If
                Else
                    'Ciclo de Firmas No Jerarquico
                    Dim ClaveDeGrupo As Integer
                    ' No sort is applied here, so the first group in table order that lists the
                    ' user's initials wins, even if later groups also list them.
                    For Each Grupo As DataRow In GruposFirmantesDT.Rows
                        Dim UsuariosDT As DataTable = UsuariosBAL.GetEntityObjects(Grupo.Item("NUM_DOC"))
                        If UsuariosDT IsNot Nothing AndAlso UsuariosDT.Rows.Count > 0 Then
                            Dim UserNameList As DataRow() = UsuariosDT.Select(String.Format("{0} = '{1}'", CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_UsuariosFirmantesInfo.Field.Iniciales.ToString(), gUsuario.Iniciales))
                            If UserNameList.Length > 0 Then
                                ClaveDeGrupo = Grupo.Item("NUM_DOC")
                                Exit For
                            End If
                        End If
                    Next
                    ' Zero means no group listed the user, which is why this branch tests it
                    ' before signing.
                    If (ClaveDeGrupo <> 0) Then
                        'Puede Firmar
                        Dim Firmas As DataTable = SignBAL.GetEntityObjectByGroup(ClaveDeGrupo)
                        If Firmas IsNot Nothing AndAlso Firmas.Rows.Count > 0 Then
                            Dim SignRows() As DataRow = Firmas.Select(String.Format("{0} = '{1}' and {2} = {3}", CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_FirmaDelDocumentoInfo.Field.Iniciales.ToString(), gUsuario.Iniciales, CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_FirmaDelDocumentoInfo.Field.IdDocumento.ToString(), CInt(Val(txtNumDoc.Text))))
                            ' This is the same duplicate rule as the hierarchical branch: initials
                            ' plus the numeric value of txtNumDoc.
                            If SignRows IsNot Nothing AndAlso SignRows.Length > 0 Then
                                'El Usuario ya ha firmado este Documento
                                Throw New Exception("El usuario ya ha firmado este documento")
                            Else
                                Dim FirmaInfo As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_FirmaDelDocumentoInfo = CreateFirma(ClaveDeGrupo, CicloInfo.Id)
                                SignBAL.Save(FirmaInfo)
                            End If
                        Else
                            'Crear la firma
                            Dim FirmaInfo As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_FirmaDelDocumentoInfo = CreateFirma(ClaveDeGrupo, CicloInfo.Id)
                            SignBAL.Save(FirmaInfo)
                        End If
                    Else
                        ' el usuario no puede firmar el documento
                        Throw New Exception("El usuario no puede firmar el documento.")
                    End If
                End If
            Else
                Throw New Exception("No existe un ciclo de firmas ara este documento.")
            End If
        Catch ex As Exception
            ' Both business-rule exceptions and unexpected errors end here with the same
            ' information icon.
            MessageBox.Show(ex.Message(), "Información", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Crea la firma de un documento del eBook
    ''' </summary>
    ''' <remarks>
    ''' Creada: 22/Noviembre/2013
    ''' Modificada: 22/Noviembre/2013
    ''' </remarks>
    Private Function CreateFirma(ByVal ClaveGrupo As Integer, ByVal CicloId As Integer) As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_FirmaDelDocumentoInfo
        ' Builds an unsaved signature record; SignDocumment saves it only after its checks pass.
        Dim Firmainfo As New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_FirmaDelDocumentoInfo()
        With Firmainfo
            ' Val reads only the leading number, so "12abc" gives 12 and an empty box gives 0.
            .DocId = CInt(Val(txtNumDoc.Text.Trim()))
            ' The local time at creation is stored as the signing time.
            .FechaFirmado = Date.Now
            .GrupoFirmante = ClaveGrupo
            .Iniciales = gUsuario.Iniciales
            .Ciclo = CicloId
        End With
        Return Firmainfo
    End Function

    Private Sub SetProgramMessage(ByVal Message As String)
        Try
            ' Exceptions from setting the caption are shown with the method name prefixed rather
            ' than passed to the caller.
            If ProgramMessageBarStaticItem IsNot Nothing Then
                ProgramMessageBarStaticItem.Caption = Message
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("SetProgramMessage: {0}", ex.Message()))
        End Try
    End Sub

    ''' <summary>
    ''' generalmente se usa cuando se construye dinamicamente la interfaz de un eBook
    ''' </summary>
    Public Function GetLayoutItem(ByVal Editor As Control, ByVal Description As String, ByVal TextVisible As Boolean) As DevExpress.XtraLayout.LayoutControlItem
        Dim lciItem As New DevExpress.XtraLayout.LayoutControlItem
        lciItem.Control = Editor
        ' Special characters are stripped from the description to form the item name, and the full
        ' description stays as the visible caption and customization text.
        lciItem.Name = Funciones.RemoveSpecialCharacters(Description) & "LayoutControlItem"
        lciItem.CustomizationFormText = Description
        lciItem.Text = Description
        lciItem.TextVisible = TextVisible
        Return lciItem
    End Function

    Private Sub CloseParentForm()
        ' Does nothing when the control has no parent form set.
        If FormParent IsNot Nothing Then
            FormParent.Close()
        End If
    End Sub

#End Region

End Class
