Imports System.Data.SqlClient
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports _Comunes

Namespace _Apunte

    ''' <summary>
    ''' Imports the rows of an Excel file kept in the database: each row read is handed to the
    ''' stored procedure SPParaImportar with @IDIMPORTAR and its values, named by the header.
    ''' Then the column Campo of the record IdRegistroImportarDatos of the table Formulario, when
    ''' both are given, takes the number of rows imported.
    ''' </summary>
    Public Class cInterfaceExcelPlan

        ''' <summary>
        ''' Joined to the file name with no separator, so it must end in one, as the folder from
        ''' GetPhysycalTmpPath does.
        ''' </summary>
        Private ReadOnly pRutaTmp As String
        Private ReadOnly pCom As cComunArea
        Private ReadOnly pInfo As cExcel2PlanInfo

        Public Sub New(ByVal RutaTmp As String, ByVal cCom As cComunArea, ByVal Info As cExcel2PlanInfo)
            pRutaTmp = RutaTmp
            pCom = cCom
            pInfo = Info
        End Sub

        ''' <summary>
        ''' Returns how many rows were handed to the stored procedure; empty rows that were skipped
        ''' are not counted.
        ''' </summary>
        Public Function ProcesarExcel() As Integer
            Dim tabla As String = HttpUtility.UrlDecode(pInfo.NBTabla)
            ' The table, file column and filter column names arrive URL-encoded and are decoded
            ' first; the file's bytes are the first column of the record.
            Dim cs As New cSelect_(pCom.BaseDatos, "SELECT [" & HttpUtility.UrlDecode(pInfo.NBCampoFichero) & "] FROM [" & tabla & "] WHERE [" & HttpUtility.UrlDecode(pInfo.NBCampofiltro) & "] = @ID", "@ID", pInfo.IdRegistroLeerFichero)
            If cs.EOF Then Throw New Exception(pCom.GetWord("¬No existe el fichero") & " " & pInfo.IdRegistroLeerFichero)
            ' The GUID prefix keeps two imports of the same file name apart, and GetFileName keeps
            ' only the name part of NombreFichero.
            Dim ruta As String = pRutaTmp & Guid.NewGuid().ToString("N") & "_" & IO.Path.GetFileName(HttpUtility.UrlDecode(pInfo.NombreFichero))
            IO.File.WriteAllBytes(ruta, CType(cs.Campo(0), Byte()))

            ' GetSheet returns Nothing for a sheet name that is not in the workbook, and that case
            ' is turned into the exception below.
            Dim hoja As ISheet = WorkbookFactory.Create(ruta).GetSheet(pInfo.EXHojaExcel)
            If hoja Is Nothing Then Throw New Exception(pCom.GetWord("¬No existe la hoja") & " " & pInfo.EXHojaExcel)
            ' FilaCabecera counts from 1 and NPOI counts from 0, so 1 reads row index 0.
            Dim cabecera As IRow = hoja.GetRow(pInfo.FilaCabecera - 1)
            Dim columnas As New List(Of Integer)
            If cUtilCadena.IsNull(pInfo.ExColumnasExcel) Then
                ' LastCellNum is one past the last cell's index, so this loop takes every header
                ' position.
                For c As Integer = 0 To cabecera.LastCellNum - 1
                    columnas.Add(c)
                Next
            Else
                For Each letra As String In pInfo.ExColumnasExcel.Split(","c)
                    ' Letters map to 0-based indexes, so "A, C" gives 0 and 2.
                    columnas.Add(CellReference.ConvertColStringToIndex(letra.Trim()))
                Next
            End If
            ' Keeps the first UltimaColumna entries of the list. Six columns with UltimaColumna 4
            ' keep the first four; a value that is not numeric keeps them all.
            If IsNumeric(pInfo.UltimaColumna) AndAlso columnas.Count > CInt(pInfo.UltimaColumna) Then columnas.RemoveRange(CInt(pInfo.UltimaColumna), columnas.Count - CInt(pInfo.UltimaColumna))

            Dim parametros As New List(Of String)
            For Each c As Integer In columnas
                ' Parameter names come from the header text with spaces turned into underscores,
                ' so "Fecha alta" becomes @Fecha_alta. They must match the procedure's parameters.
                parametros.Add("@" & cabecera.GetCell(c).ToString().Trim().Replace(" ", "_"))
            Next

            Dim importadas As Integer = 0
            Dim vacias As Integer = 0
            ' ComenzarPorFila counts from 1, so 2 starts at index 1. LastRowNum is the last row's
            ' 0-based index and is included.
            For r As Integer = pInfo.ComenzarPorFila - 1 To hoja.LastRowNum
                ' The limit is checked before each row, and only rows actually imported count
                ' toward it.
                If pInfo.NumFilas > 0 AndAlso importadas >= pInfo.NumFilas Then Exit For
                Dim fila As IRow = hoja.GetRow(r)
                Dim valores As New List(Of Object)
                For Each c As Integer In columnas
                    valores.Add(Valor(If(fila Is Nothing, Nothing, fila.GetCell(c))))
                Next
                ' A row counts as empty when every read cell gives DBNull, and so does a row that
                ' is not there at all. With FilasCortarLectura 3, the third empty row in a row
                ' ends the read; empty rows are never sent.
                If valores.TrueForAll(Function(v As Object) IsDBNull(v)) Then
                    vacias += 1
                    If pInfo.FilasCortarLectura > 0 AndAlso vacias >= pInfo.FilasCortarLectura Then Exit For
                    Continue For
                End If
                ' A row with data resets the count, so only consecutive empty rows can stop the
                ' read.
                vacias = 0
                ' A new command is made for each row, using the decoded procedure name on the
                ' session's connection.
                Using cmd As New SqlCommand(HttpUtility.UrlDecode(pInfo.ExSPImportar), pCom.BaseDatos)
                    cmd.CommandType = CommandType.StoredProcedure
                    ' @IDIMPORTAR goes first, then parametros(i) paired with valores(i), both in
                    ' the same column order.
                    cmd.Parameters.AddWithValue("@IDIMPORTAR", pInfo.IdRegistroImportarDatos)
                    For i As Integer = 0 To columnas.Count - 1
                        cmd.Parameters.AddWithValue(parametros(i), valores(i))
                    Next
                    cmd.ExecuteNonQuery()
                End Using
                importadas += 1
            Next

            ' The count is written only when both the table and the column are named.
            If Not cUtilCadena.IsNull(pInfo.FORMNombre) AndAlso Not cUtilCadena.IsNull(pInfo.FORMCampo) Then
                Using cmd As New SqlCommand("UPDATE [" & pInfo.FORMNombre & "] SET [" & pInfo.FORMCampo & "] = @N WHERE [ID] = @ID", pCom.BaseDatos)
                    cmd.Parameters.AddWithValue("@N", importadas)
                    cmd.Parameters.AddWithValue("@ID", pInfo.IdRegistroImportarDatos)
                    cmd.ExecuteNonQuery()
                End Using
            End If
            Return importadas
        End Function

        ''' <summary>
        ''' Blank or missing cells become DBNull, and numbers not formatted as dates become Double.
        ''' Everything else is passed as the cell's text, and text that is only whitespace becomes
        ''' DBNull.
        ''' </summary>
        Private Shared Function Valor(ByVal Celda As ICell) As Object
            If Celda Is Nothing OrElse Celda.CellType = CellType.Blank Then Return DBNull.Value
            If Celda.CellType = CellType.Numeric AndAlso Not DateUtil.IsCellDateFormatted(Celda) Then Return Celda.NumericCellValue
            Dim texto As String = Celda.ToString()
            Return IIf(texto.Trim() = String.Empty, DBNull.Value, texto)
        End Function

    End Class

End Namespace
