Imports NPOI.XSSF.UserModel

''' <summary>xls_WFExcel2Plan.aspx, with a view and its INSTEAD OF INSERT trigger for the procedure.</summary>
Public Class ImportarTests

    ''' <summary>
    ''' The view SP_IMPORTAR and its INSTEAD OF INSERT trigger act as the import procedure: every
    ''' row inserted into the view lands in T_FILAS.
    ''' </summary>
    Public Sub New()
        Valor("DROP TABLE IF EXISTS [T_FICHERO]")
        Valor("DROP TABLE IF EXISTS [T_FILAS]")
        Valor("DROP VIEW IF EXISTS [SP_IMPORTAR]")
        Valor("CREATE TABLE [T_FICHERO] ([ID] INTEGER PRIMARY KEY, [FICHERO] BLOB, [FILAS] INTEGER)")
        Valor("CREATE TABLE [T_FILAS] ([N] INTEGER PRIMARY KEY, [IDIMPORTAR] INTEGER, [NOMBRE] NVARCHAR(50), [CANTIDAD] INTEGER)")
        Valor("CREATE VIEW [SP_IMPORTAR] AS SELECT NULL AS [IDIMPORTAR], NULL AS [NOMBRE], NULL AS [CANTIDAD]")
        Valor("CREATE TRIGGER [SP_IMPORTAR_CUERPO] INSTEAD OF INSERT ON [SP_IMPORTAR] BEGIN " &
              "INSERT INTO [T_FILAS] ([IDIMPORTAR], [NOMBRE], [CANTIDAD]) VALUES (NEW.[IDIMPORTAR], NEW.[NOMBRE], NEW.[CANTIDAD]); END")
        ' A header, four rows with an empty one among them, then three empty rows and one more.
        Dim libro As New XSSFWorkbook()
        Dim hoja = libro.CreateSheet("Datos")
        ' Each array holds row index, name and amount. Indexes 0, 1, 2, 4, 5 and 9 leave row 3
        ' empty between b and c, and rows 6 to 8 empty before e. The header gets text cells, the
        ' data rows numeric ones.
        For Each fila In {({0, "Nombre", "Cantidad"}), ({1, "a", "1"}), ({2, "b", "2"}), ({4, "c", "3"}), ({5, "d", "4"}), ({9, "e", "5"})}
            Dim r = hoja.CreateRow(CInt(fila(0)))
            r.CreateCell(0).SetCellValue(CStr(fila(1)))
            If CInt(fila(0)) = 0 Then r.CreateCell(1).SetCellValue(CStr(fila(2))) Else r.CreateCell(1).SetCellValue(CDbl(fila(2)))
        Next
        Dim ms As New IO.MemoryStream()
        libro.Write(ms)
        ' The workbook is stored as the BLOB of row 3, which the page locates through IdFichero,
        ' Tabla, CampoFichero and CampoFiltro.
        Valor("INSERT INTO [T_FICHERO] ([ID], [FICHERO]) VALUES (3, @F)", "@F", ms.ToArray())
    End Sub

    ''' <summary>
    ''' Shared parameters: columns A and B, header on sheet row 1, data from row 2, every row passed
    ''' to SP_IMPORTAR with idImportar 7. Each test appends the sheet and the stopping rules.
    ''' </summary>
    Private Shared Function Importar(ByVal Resto As String) As String
        Return Texto("xls_WFExcel2Plan.aspx?IdFichero=3&Tabla=T_FICHERO&CampoFichero=FICHERO&CampoFiltro=ID&NombreFichero=f.xlsx" &
                     "&ColumnasExcel=A,B&UltimaColumna=2&FilaCabecera=1&ComenzarPorFila=2&SPParaImportar=SP_IMPORTAR&idImportar=7" & Resto)
    End Function

    ''' <summary>
    ''' Reads N from 1 up to the row count, so it assumes N numbers the rows in arrival order. Each
    ''' row is shown as IDIMPORTAR:NOMBRE followed by CANTIDAD, for example 7:a1.
    ''' </summary>
    Private Shared Function Importadas() As String
        Dim l As New List(Of String)
        For n As Integer = 1 To CInt(Valor("SELECT COUNT(*) FROM [T_FILAS]"))
            l.Add(CStr(Valor("SELECT [IDIMPORTAR] || ':' || [NOMBRE] || [CANTIDAD] FROM [T_FILAS] WHERE [N] = @N", "@N", n)))
        Next
        Return String.Join(" ", l)
    End Function

    <Fact>
    Public Sub LasFilasLeidasPasanAlProcedimientoEnOrden()
        ' When ID=3 is given, 3 reaches the rows instead of idImportar 7. The imported count 4 is
        ' written to the FILAS column of row 3, named by Formulario and Campo. cerrarNav=1 turns
        ' the answer into a window-closing script.
        Dim html As String = Importar("&HojaExcel=Datos&FilasCortarLectura=2&cerrarNav=1&ID=3&Formulario=T_FICHERO&Campo=FILAS")
        Assert.StartsWith("<script languaje='javascript'>window.open('', '_self', '');window.close();</script>", html)
        Assert.Equal("3:a1 3:b2 3:c3 3:d4", Importadas())
        Assert.Equal(4L, Valor("SELECT [FILAS] FROM [T_FICHERO] WHERE [ID] = 3"))
    End Sub

    <Fact>
    Public Sub LaLecturaSeCortaTrasLasFilasVaciasOElNumeroDeFilas()
        ' Rows 6, 7 and 8 make three consecutive empty rows, so a limit of 3 stops before e while
        ' the single empty row 3 is passed. A limit of 4 lets e through, and NumFilas=2 keeps only
        ' a and b.
        Importar("&HojaExcel=Datos&FilasCortarLectura=3")
        Assert.Equal("7:a1 7:b2 7:c3 7:d4", Importadas())
        Valor("DELETE FROM [T_FILAS]")
        Importar("&HojaExcel=Datos&FilasCortarLectura=4&NumFilas=9")
        Assert.EndsWith("7:d4 7:e5", Importadas())
        Valor("DELETE FROM [T_FILAS]")
        Importar("&HojaExcel=Datos&NumFilas=2")
        Assert.EndsWith("7:a1 7:b2", Importadas())
    End Sub

    <Fact>
    Public Sub UnaHojaQueNoEstaEsUnError()
        Dim logs As Long = CLng(Valor("SELECT COUNT(*) FROM [_USB_LOG]"))
        ' A sheet name missing from the workbook returns an error text and adds one log row.
        Assert.StartsWith("Se produjo un error:No existe la hoja Otra", Importar("&HojaExcel=Otra"))
        Assert.Equal(logs + 1, CLng(Valor("SELECT COUNT(*) FROM [_USB_LOG]")))
    End Sub

End Class
