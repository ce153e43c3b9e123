Namespace _Apunte

    ''' <summary>A value of a record: a field's data, or a variable's.</summary>
    Public Class cDatoProceso

        Public Enum eModoSqlValue
            Valor
            SqlValue
        End Enum

        Public Valor As Object = Nothing

        Public Sub New(Optional ByVal Valor As Object = Nothing)
            Me.Valor = Valor
        End Sub

        ''' <summary>The value as text, or in SqlValue mode as an SQL literal.</summary>
        Public Function GetValor(ByVal Modo As eModoSqlValue) As String
            Dim nulo As Boolean = Valor Is Nothing OrElse IsDBNull(Valor)
            If Modo = eModoSqlValue.Valor Then Return IIf(nulo, String.Empty, Convert.ToString(Valor))
            If nulo Then Return "NULL"
            If TypeOf Valor Is String Then Return "'" & CStr(Valor).Replace("'", "''") & "'"
            Return Convert.ToString(Valor, Globalization.CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
