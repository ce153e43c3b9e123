Imports NPOI.SS.UserModel
Imports _Comunes

Namespace _Apunte

    ''' <summary>The activity list of a node as an xlsx workbook.</summary>
    Public Class cTablaListaActividades_Xls

        Private ReadOnly pCom As cComunArea
        Private ReadOnly pNodo As cPrimerVistazoAtributo
        ''' <summary>
        ''' Set only by CrearWorkBook, so WriteToFile needs a prior CrearWorkBook that returned
        ''' True.
        ''' </summary>
        Private pLibro As IWorkbook

        Public Sub New(ByVal cCom As cComunArea, ByVal Nodo As cPrimerVistazoAtributo)
            pCom = cCom
            pNodo = Nodo
        End Sub

        ''' <summary>False when there is no node or its query fails.</summary>
        Public Function CrearWorkBook() As Boolean
            If pNodo Is Nothing Then Return False
            ' No page is passed; the list is used only for its query and data.
            Dim t As New cTablaListaActividades(pCom, Nothing)
            ' Each part of the node's SQL goes through Sustituir before the list assembles the
            ' statement.
            t.SqlSelect = Sustituir(pNodo.SqL4Select)
            t.SqlWhere = Sustituir(pNodo.SqlCond)
            t.SqlOrder = Sustituir(pNodo.SqlOrden)
            t.SqlGroup = Sustituir(pNodo.SqlGroup)
            t.SqlFromGroup = Sustituir(pNodo.SqlFromGroup)
            t.NombreForm = pNodo.CatalogFormularioDesigner
            ' A failed query is already logged by ActualizarDatos, and no workbook is made.
            If Not t.ActualizarDatos() Then Return False
            t.CargarColumnas()
            pLibro = _Utlxls.c2ExcelNPOI.CrearLibro(t.Columnas, t.Filas())
            Return True
        End Function

        Public Function WriteToFile(ByVal Ruta As String) As Boolean
            Return _Utlxls.c2ExcelNPOI.Guardar(pLibro, Ruta)
        End Function

        Private Function Sustituir(ByVal Texto As String) As String
            ' Asks for values in SqlValue mode, the mode in which cDatoProceso.GetValor gives SQL
            ' literals: quoted strings with doubled quotes, and NULL for no value.
            Return cUtilSustituirVariables.SustituirVariables(pCom, Texto, Nothing, "", Nothing, Nothing, cDatoProceso.eModoSqlValue.SqlValue, True, True, True, 0)
        End Function

    End Class

End Namespace
