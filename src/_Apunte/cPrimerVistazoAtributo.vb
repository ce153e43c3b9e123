Namespace _Apunte

    ''' <summary>A node of the activity list: the parts of the list's SQL and the list's form.</summary>
    Public Class cPrimerVistazoAtributo

        Public SqL4Select As String
        Public SqlCond As String
        Public SqlOrden As String
        Public SqlGroup As String
        Public SqlFromGroup As String
        Public CatalogFormularioDesigner As String

    End Class

End Namespace
