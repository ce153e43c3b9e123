Namespace _Comunes

    Public Class cUtilCadena

        ''' <summary>True for Nothing, DBNull and a text that is empty or blank.</summary>
        Public Shared Function IsNull(ByVal Valor As Object) As Boolean
            Return Valor Is Nothing OrElse IsDBNull(Valor) OrElse Valor.ToString().Trim() = String.Empty
        End Function

        ''' <summary>The text when it is a number, else PorDefecto.</summary>
        Public Shared Function Str2StrNum(ByVal Texto As String, ByVal PorDefecto As String) As String
            If Not IsNull(Texto) AndAlso IsNumeric(Texto) Then Return Texto.Trim()
            Return PorDefecto
        End Function

        ''' <summary>The text without the characters that a file name can't hold.</summary>
        Public Shared Function NormalizarCadenaParaNombreDeFichero(ByVal Texto As String) As String
            If Texto Is Nothing Then Return String.Empty
            Dim sb As New System.Text.StringBuilder
            For Each c As Char In Texto
                If Not Char.IsControl(c) AndAlso "\/:*?""<>|".IndexOf(c) < 0 Then sb.Append(c)
            Next
            Return sb.ToString().Trim()
        End Function

    End Class

End Namespace
