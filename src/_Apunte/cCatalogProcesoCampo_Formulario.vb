Namespace _Apunte

    ''' <summary>A sub-form field: a grid of the child form's records of the loaded record.</summary>
    Public Class cCatalogProcesoCampo_Formulario
        Inherits cCatalogProcesoCampo

        ''' <summary>The child form, loaded with its fields.</summary>
        Public FomularioParaColumnas As cCatalogFormulario
        ''' <summary>The child column that holds the parent record's ID.</summary>
        Public ColumnaPadre As String

    End Class

End Namespace
