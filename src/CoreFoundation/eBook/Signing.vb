' Part E: signing documents. Cycles of a book, their groups of signers, the signers and the signatures.
' Internal books: every table's key column is NUM_DOC (see schema-parts.sql).
Imports LORVAVEX.PROCNASA.DataAccess

Namespace Global.LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks

    Public Class CLS_CicloDeFirmasInfo
        Public Enum eTipoDeCiclo
            Jerarquico = 0
            NoJerarquico = 1
        End Enum
        Public Property Id As Integer
        Public Property TipodeCiclo As eTipoDeCiclo
    End Class

    Public Class CLS_GruposFirmantesInfo
        ''' <summary>Columns of eBookSignerGroups.</summary>
        Public Enum Field
            NUM_DOC
            CicloId
            Descripcion
            OrdenJerarquico
        End Enum
    End Class

    Public Class CLS_UsuariosFirmantesInfo
        ''' <summary>Columns of eBookSigners.</summary>
        Public Enum Field
            NUM_DOC
            GrupoId
            Iniciales
        End Enum
    End Class

    Public Class CLS_FirmaDelDocumentoInfo
        ''' <summary>Columns of eBookDocumentSignatures.</summary>
        Public Enum Field
            NUM_DOC
            IdDocumento
            FechaFirmado
            GrupoFirmante
            Iniciales
            Ciclo
        End Enum
        Public Property DocId As Integer
        Public Property FechaFirmado As Date
        Public Property GrupoFirmante As Integer
        Public Property Iniciales As String = ""
        Public Property Ciclo As Integer
    End Class

End Namespace

Namespace Global.LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks

    Partial Public Class CLS_CicloDeFirmasBAL

        ''' <summary>The book's first cycle, or Nothing when it has none.</summary>
        Public Function GetCicloByBookId(bookId As Integer) As EntityObjects.InternalBooks.CLS_CicloDeFirmasInfo
            Return GetEntityObject(FirstRow(GetCiclosByBookId(bookId)))
        End Function

        Public Function GetEntityObject(id As Integer) As EntityObjects.InternalBooks.CLS_CicloDeFirmasInfo
            Return GetEntityObject(FirstRow(SqlHelper.ExecuteDataTable("SELECT * FROM eBookSignatureCycles WHERE NUM_DOC = @p0", id)))
        End Function

        Public Function GetEntityObject(row As DataRow) As EntityObjects.InternalBooks.CLS_CicloDeFirmasInfo
            If row Is Nothing Then Return Nothing
            Return New EntityObjects.InternalBooks.CLS_CicloDeFirmasInfo With {
                .Id = RInt(row, "NUM_DOC"), .TipodeCiclo = RInt(row, "TipodeCiclo")}
        End Function
    End Class

    Public Class CLS_GruposFirmantesBAL
        ''' <summary>The cycle's groups of signers (columns of CLS_GruposFirmantesInfo.Field).</summary>
        Public Function GetEntityObjects(cicloId As Integer) As DataTable
            Return SqlHelper.ExecuteDataTable("SELECT * FROM eBookSignerGroups WHERE CicloId = @p0 ORDER BY NUM_DOC", cicloId)
        End Function
    End Class

    Public Class CLS_UsuariosFirmantesBAL
        ''' <summary>The group's signers (columns of CLS_UsuariosFirmantesInfo.Field).</summary>
        Public Function GetEntityObjects(grupoId As Integer) As DataTable
            Return SqlHelper.ExecuteDataTable("SELECT * FROM eBookSigners WHERE GrupoId = @p0 ORDER BY NUM_DOC", grupoId)
        End Function
    End Class

    Public Class CLS_FirmaDelDocumentoBAL
        ''' <summary>The signatures given for the group (columns of CLS_FirmaDelDocumentoInfo.Field).</summary>
        Public Function GetEntityObjectByGroup(grupoId As Integer) As DataTable
            Return SqlHelper.ExecuteDataTable("SELECT * FROM eBookDocumentSignatures WHERE GrupoFirmante = @p0 ORDER BY NUM_DOC", grupoId)
        End Function

        Public Function Save(info As EntityObjects.InternalBooks.CLS_FirmaDelDocumentoInfo) As Integer
            Return SqlHelper.ExecuteNonQuery("INSERT INTO eBookDocumentSignatures (IdDocumento, FechaFirmado, GrupoFirmante, Iniciales, Ciclo) VALUES (@p0, @p1, @p2, @p3, @p4)",
                                             info.DocId, info.FechaFirmado, info.GrupoFirmante, info.Iniciales, info.Ciclo)
        End Function
    End Class

End Namespace

''' <summary>Picks one of a book's signature cycles.</summary>
Public Class xEBD320010
    Inherits Form

    Private ReadOnly grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
        .AllowUserToDeleteRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}

    ''' <summary>The cycles to choose from; NUM_DOC is the cycle's id.</summary>
    Public Property CicloDAtaTable As DataTable
    ''' <summary>The chosen cycle's NUM_DOC, after OK.</summary>
    Public Property CicloId As Integer

    Public Sub New()
        Dim buttons = PartsForms.SetUpDialog(Me, "Ciclos de firmas", New Size(480, 320), True, grid)
        AddHandler grid.CellDoubleClick, Sub() buttons.Item1.PerformClick()
        AddHandler buttons.Item1.Click, Sub()
                                            If grid.CurrentRow Is Nothing Then DialogResult = DialogResult.None : Return
                                            CicloId = CInt(DirectCast(grid.CurrentRow.DataBoundItem, DataRowView)("NUM_DOC"))
                                        End Sub
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        grid.DataSource = CicloDAtaTable
    End Sub
End Class
