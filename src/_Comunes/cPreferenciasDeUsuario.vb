Namespace _Comunes

    ''' <summary>The user's preferences, made by cUtilMisc.PrepararPagina_; the pages read none yet.</summary>
    Public Class cPreferenciasDeUsuario
    End Class

End Namespace
