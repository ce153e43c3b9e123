Namespace _Comunes

    ''' <summary>An error of the application that has been written to the log row IdLog.</summary>
    Public Class cALVAVEXException
        Inherits Exception

        Public IdLog As Long

        Public Sub New(ByVal Mensaje As String, ByVal IdLog As Long)
            MyBase.New(Mensaje)
            Me.IdLog = IdLog
        End Sub

    End Class

End Namespace
