Namespace _Apunte

    Public Class cAuxListaActividades

        ''' <summary>
        ''' Its two values, by name, are the normal activity list and its XLS print mode.
        ''' </summary>
        Public Enum eModoFuncionamiento
            ListaActividadesModoNormal
            ListaActividadesModoImprimirXLS
        End Enum

    End Class

End Namespace
