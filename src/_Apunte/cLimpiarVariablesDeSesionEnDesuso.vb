Imports _Comunes

Namespace _Apunte

    ''' <summary>
    ''' The control that removes a session entry once the page that shows it has been sent, so
    ''' that entries left by callers do not stay in the session until it times out.
    ''' </summary>
    Public Class cLimpiarVariablesDeSesionEnDesuso
        Inherits Control

        Private ReadOnly pClave As String

        Private Sub New(ByVal Clave As String)
            pClave = Clave
        End Sub

        Public Shared Function CreateControl(ByVal Clave As String, ByVal cCom As cComunArea) As Control
            Return New cLimpiarVariablesDeSesionEnDesuso(Clave)
        End Function

        Protected Overrides Sub OnUnload(ByVal e As EventArgs)
            Page.Session.Remove(pClave)
            MyBase.OnUnload(e)
        End Sub

    End Class

End Namespace
