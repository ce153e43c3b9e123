Imports _Comunes

Namespace _Apunte

    ''' <summary>
    ''' The activity list: SqlSelect, then SqlFromGroup, WHERE SqlWhere AND SqlAdicionalcond,
    ''' GROUP BY SqlGroup and ORDER BY SqlOrder, each part only when given.
    ''' </summary>
    Public Class cTablaListaActividades

        Private ReadOnly pCom As cComunArea
        Public Id As String
        Public SqlSelect As String
        Public SqlWhere As String
        Public SqlGroup As String
        Public SqlFromGroup As String
        Public NombreForm As String
        Public SqlAdicionalcond As String
        Public SqlOrder As String
        Public CSSHead As String
        Public CSSRow1 As String
        Public CSSRow2 As String
        Public CSSRowSelected As String
        Public Datos As DataTable = Nothing
        Public Columnas As New List(Of String)

        ''' <summary>
        ''' Pagina is not kept.
        ''' </summary>
        Public Sub New(ByVal cCom As cComunArea, ByVal Pagina As Page)
            pCom = cCom
        End Sub

        Public ReadOnly Property Sql() As String
            Get
                ' The parts are joined with single spaces, and SqlFromGroup goes right after the
                ' select. Each condition is wrapped in parentheses so an OR inside one cannot bind
                ' across the AND. For example, "SELECT * FROM T", SqlWhere "a=1 OR b=2",
                ' SqlAdicionalcond "c=3" and SqlOrder "a" give "SELECT * FROM T WHERE (a=1 OR b=2)
                ' AND (c=3) ORDER BY a".
                Dim s As String = SqlSelect
                If Not cUtilCadena.IsNull(SqlFromGroup) Then s &= " " & SqlFromGroup
                Dim condiciones As New List(Of String)
                If Not cUtilCadena.IsNull(SqlWhere) Then condiciones.Add("(" & SqlWhere & ")")
                If Not cUtilCadena.IsNull(SqlAdicionalcond) Then condiciones.Add("(" & SqlAdicionalcond & ")")
                If condiciones.Count > 0 Then s &= " WHERE " & String.Join(" AND ", condiciones)
                If Not cUtilCadena.IsNull(SqlGroup) Then s &= " GROUP BY " & SqlGroup
                If Not cUtilCadena.IsNull(SqlOrder) Then s &= " ORDER BY " & SqlOrder
                Return s
            End Get
        End Property

        ''' <summary>Runs the list's query; False, and logged, when it fails.</summary>
        Public Function ActualizarDatos(ByVal ParamArray Opciones() As Object) As Boolean
            Try
                ' Datos is replaced only when the query succeeds; on failure it keeps its earlier
                ' value.
                Datos = New cSelect_(pCom.BaseDatos, Sql).Tabla
                Return True
            Catch ex As Exception
                pCom.Log("cTablaListaActividades.ActualizarDatos: " & ex.Message, "ERROR")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Needs Datos loaded by ActualizarDatos first; the names are taken in the DataTable's
        ''' column order.
        ''' </summary>
        Public Sub CargarColumnas(ByVal ParamArray Opciones() As Object)
            Columnas.Clear()
            For Each dc As DataColumn In Datos.Columns
                Columnas.Add(dc.ColumnName)
            Next
        End Sub

        ''' <summary>The rows of the list, in the order of its columns.</summary>
        Public Function Filas() As List(Of Object())
            Dim l As New List(Of Object())
            ' Gives an empty list until both Datos and Columnas are loaded, so CargarColumnas must
            ' run before this. Each ItemArray follows the DataTable's column order, which matches
            ' Columnas.
            If Datos IsNot Nothing AndAlso Columnas.Count > 0 Then
                For Each dr As DataRow In Datos.Rows
                    l.Add(dr.ItemArray)
                Next
            End If
            Return l
        End Function

        Public Sub InsertarTablaParaImprimir(ByVal Contenedor As Control)
            ' Columnas become the header cells, and the rows alternate CSSRow1 and CSSRow2 after
            ' the CSSHead row.
            Dim t As UI.HtmlControls.HtmlTable = cUtilMisc.TablaHtml(Columnas, Filas(), CSSHead, CSSRow1, CSSRow2)
            t.ID = Id
            Contenedor.Controls.Add(t)
        End Sub

    End Class

End Namespace
