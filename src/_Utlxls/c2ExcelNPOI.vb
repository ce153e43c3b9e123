Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports _Apunte

Namespace _Utlxls

    ''' <summary>A sub-form field's grid as an xlsx workbook.</summary>
    Public Class c2ExcelNPOI

        Private ReadOnly pCampo As cCatalogProcesoCampo_Formulario
        Private ReadOnly pSel As _Comunes.cSelect_
        ''' <summary>
        ''' Set only by CrearWorkBook. If WriteToFile runs before a successful CrearWorkBook,
        ''' Guardar gets Nothing and returns False.
        ''' </summary>
        Private pLibro As IWorkbook

        Public Sub New(ByVal Campo As cCatalogProcesoCampo_Formulario, ByVal Sel As _Comunes.cSelect_)
            pCampo = Campo
            pSel = Sel
        End Sub

        Public Function CrearWorkBook(ByVal ParamArray Opciones() As Object) As Boolean
            Try
                ' The headers and rows come from cControlCampoformulario2Excel. Any exception
                ' there or in CrearLibro is reported only as False, and pLibro keeps its earlier
                ' value.
                pLibro = CrearLibro(cControlCampoformulario2Excel.Cabeceras(pCampo), cControlCampoformulario2Excel.Filas(pCampo, pSel))
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function WriteToFile(ByVal Ruta As String) As Boolean
            Return Guardar(pLibro, Ruta)
        End Function

        ''' <summary>A workbook of one sheet: the header row, then a row per record.</summary>
        Public Shared Function CrearLibro(ByVal Cabeceras As IList(Of String), ByVal Filas As IEnumerable(Of Object())) As IWorkbook
            Dim libro As New XSSFWorkbook
            Dim hoja As ISheet = libro.CreateSheet("Datos")
            Dim fila As IRow = hoja.CreateRow(0)
            For i As Integer = 0 To Cabeceras.Count - 1
                fila.CreateCell(i).SetCellValue(Cabeceras(i))
            Next
            For Each f As Object() In Filas
                ' LastRowNum is the index of the last row made, so this appends: the header is row
                ' 0 and the first record goes to row 1.
                fila = hoja.CreateRow(hoja.LastRowNum + 1)
                For i As Integer = 0 To f.Length - 1
                    If WFSGExcel.EsNumero(f(i)) Then
                        fila.CreateCell(i).SetCellValue(Convert.ToDouble(f(i)))
                    ElseIf Not _Comunes.cUtilCadena.IsNull(f(i)) Then
                        fila.CreateCell(i).SetCellValue(f(i).ToString())
                    End If
                Next
            Next
            Return libro
        End Function

        Public Shared Function Guardar(ByVal Libro As IWorkbook, ByVal Ruta As String) As Boolean
            ' Any failure, such as a folder that doesn't exist, gives False with no message.
            Try
                Using fs As IO.FileStream = IO.File.Create(Ruta)
                    Libro.Write(fs, False)
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

    End Class

End Namespace
