Namespace Global.xBook

    ''' <summary>Runs the handlers that books' special events name.</summary>
    Public Class BookEventHandlers

        ''' <summary>
        ''' Runs the Shared method "Namespace.Type.Method" (looked up in the loaded assemblies, case-
        ''' insensitive) with (owner As Form, inParameters As String, outParameters As String). Returns
        ''' its Boolean result, or True when it returns nothing else. An unknown name throws.
        ''' </summary>
        Public Shared Function ExecuteHandler(owner As Form, name As String, inParameters As String, outParameters As String) As Boolean
            Dim full As String = If(name, "").Trim()
            Dim dot As Integer = full.LastIndexOf("."c)
            If dot <= 0 OrElse dot = full.Length - 1 Then
                Throw New Exception(String.Format("El nombre del manejador de eventos [{0}] no es válido; se espera Namespace.Clase.Método.", full))
            End If
            Dim typeName As String = full.Substring(0, dot)
            Dim methodName As String = full.Substring(dot + 1)

            Dim flags = Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.IgnoreCase
            Dim argTypes() As Type = {GetType(Form), GetType(String), GetType(String)}
            For Each asm As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
                Dim t As Type = Nothing
                Try
                    t = asm.GetType(typeName, False, True)
                Catch
                End Try
                If t Is Nothing Then Continue For
                Dim m As Reflection.MethodInfo = t.GetMethod(methodName, flags, Nothing, argTypes, Nothing)
                If m Is Nothing Then Continue For
                Dim result As Object
                Try
                    result = m.Invoke(Nothing, New Object() {owner, inParameters, outParameters})
                Catch ex As Reflection.TargetInvocationException When ex.InnerException IsNot Nothing
                    Throw ex.InnerException
                End Try
                If m.ReturnType Is GetType(Boolean) Then Return CBool(result)
                Return True
            Next
            Throw New Exception(String.Format("No se encontró el manejador de eventos [{0}]: debe ser un método Shared {1}(owner As Form, inParameters As String, outParameters As String) de la clase {2}.",
                                              full, methodName, typeName))
        End Function

    End Class

End Namespace
