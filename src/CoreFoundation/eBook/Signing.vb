' Signing documents: the cycles of a book, their groups of signers, the signers and the signatures.
' Internal books: every table's key column is NUM_DOC (see src/Data/schema.sql).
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

    ''' <summary>Signature cycles (internal table eBookSignatureCycles, key NUM_DOC).</summary>
    Public Class CLS_CicloDeFirmasBAL

        ''' <summary>The cycles of a book: NUM_DOC, BookId, Description, TipodeCiclo.</summary>
        Public Function GetCiclosByBookId(bookId As Integer) As DataTable
            Return SqlHelper.ExecuteDataTable("SELECT * FROM eBookSignatureCycles WHERE BookId = @p0 ORDER BY NUM_DOC", bookId)
        End Function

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
