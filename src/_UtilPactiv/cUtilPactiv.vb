Imports System.Collections.Specialized

Namespace _UtilPactiv

    Public Class cUtilPactiv

        ''' <summary>
        ''' Builds the connection string of the application's database from the appSettings
        ''' Gestor, Servidor, BaseDeDatos, Integrada, Usuario and Clave.
        ''' </summary>
        Public Shared Function ConexionInicialALaBaseDeDatos(ByVal config As NameValueCollection, ByRef pGestor As String, ByRef pInstanciaDDBB As String, ByRef pIntegrada As Boolean, ByRef sMensaje As String) As String
            ' The ByRef outputs are set before the check, so the caller gets Gestor, Servidor and
            ' the Integrada flag even when the result is empty.
            pGestor = config("Gestor")
            pInstanciaDDBB = config("Servidor")
            ' Only the exact text "1" gives Integrated Security; any other value, or a missing
            ' key, means an SQL login with Usuario and Clave.
            pIntegrada = (config("Integrada") = "1")
            If String.IsNullOrEmpty(pInstanciaDDBB) Then
                sMensaje = "Falta el servidor de la base de datos en la configuración"
                Return String.Empty
            End If
            ' Values are pasted in as they are: with Servidor "srv" and BaseDeDatos "app" this
            ' gives Data Source=srv;Initial Catalog=app;Persist Security Info=True; followed by
            ' one of the two endings.
            Dim cad As String = "Data Source=" & pInstanciaDDBB & ";Initial Catalog=" & config("BaseDeDatos") & ";Persist Security Info=True;"
            If pIntegrada Then
                Return cad & "Integrated Security=True;"
            End If
            Return cad & "User ID=" & config("Usuario") & ";Password=" & config("Clave") & ";"
        End Function

    End Class

End Namespace
