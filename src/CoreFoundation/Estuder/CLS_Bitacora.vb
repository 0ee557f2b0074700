Imports LORVAVEX.PROCNASA.DataAccess

Namespace Global.LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects

    Public Class CLS_BitacoraInfo
        Public Enum eType
            eBookCaptura = 1
            Operation = 2
            FILE_LINK = 3
        End Enum
    End Class

End Namespace

Namespace Global.LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer

    ''' <summary>The log (table Bitacora).</summary>
    Public Class CLS_Bitacora
        Public Sub PushBitacora(userId As Integer, type As EntityObjects.CLS_BitacoraInfo.eType, text As String)
            ' The type is stored by its member name, so eType.Operation is saved as the text
            ' "Operation" rather than 2. A Nothing text is stored as an empty string, and Fecha
            ' takes the local clock at the moment of the call.
            SqlHelper.ExecuteNonQuery("INSERT INTO Bitacora (UserId, Type, Text, Fecha) VALUES (@p0, @p1, @p2, @p3)",
                                      userId, type.ToString(), If(text, ""), Date.Now)
        End Sub
    End Class

End Namespace
