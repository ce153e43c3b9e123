Imports System.Text.RegularExpressions
Imports _Comunes

Namespace _Apunte

    ''' <summary>
    ''' Variables in a text: {{NAME}} stands for the value of the option NAME of OPCIONES, in
    ''' SqlValue mode as an SQL literal.
    ''' </summary>
    Public Class cUtilSustituirVariables

        Public Shared Function SustituirVariables(ByVal cCom As cComunArea, ByVal Texto As String, ByVal Formulario As Object, ByVal Prefijo As String, ByVal Registro As Object, ByVal Datos As Object, ByVal Modo As cDatoProceso.eModoSqlValue, ByVal ParamArray Opciones() As Object) As String
            If Texto Is Nothing Then Return Texto
            Return Regex.Replace(Texto, "\{\{(\w+)\}\}", Function(m As Match) New cDatoProceso(cCom.GetOpcionValue(m.Groups(1).Value)).GetValor(Modo))
        End Function

    End Class

End Namespace
