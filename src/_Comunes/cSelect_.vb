Imports System.Data.SqlClient

Namespace _Comunes

    ''' <summary>
    ''' The rows of a query, read one after another. Parametros are pairs of name and value.
    ''' </summary>
    Public Class cSelect_

        Public ReadOnly Tabla As New DataTable
        Private pFila As Integer = 0

        Public Sub New(ByVal BaseDatos As SqlConnection, ByVal Sql As String, ByVal ParamArray Parametros() As Object)
            Using cmd As New SqlCommand(Sql, BaseDatos), da As New SqlDataAdapter(cmd)
                For i As Integer = 0 To Parametros.Length - 2 Step 2
                    cmd.Parameters.AddWithValue(Parametros(i), If(Parametros(i + 1), DBNull.Value))
                Next
                da.Fill(Tabla)
            End Using
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return Tabla.Rows.Count
            End Get
        End Property

        Public ReadOnly Property EOF() As Boolean
            Get
                Return pFila >= Count
            End Get
        End Property

        Public Sub MoveNext()
            pFila += 1
        End Sub

        ''' <summary>A field of the current row, by index or by name.</summary>
        Public Function Campo(ByVal Columna As Object) As Object
            If TypeOf Columna Is String Then Return Tabla.Rows(pFila)(CStr(Columna))
            Return Tabla.Rows(pFila)(CInt(Columna))
        End Function

    End Class

End Namespace
