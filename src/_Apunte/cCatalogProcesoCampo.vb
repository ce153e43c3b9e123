Namespace _Apunte

    ''' <summary>A field of a form of the catalog, with its value in the loaded record.</summary>
    Public Class cCatalogProcesoCampo

        Public Formulario As cCatalogFormulario
        Public Nombre As String
        Public ColumnName As String
        Public Titulo As String
        Public MiDatoProceso As New cDatoProceso

    End Class

End Namespace
