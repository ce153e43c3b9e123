Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports NPOI.XSSF.UserModel
Imports NPOI.XWPF.UserModel

' The tests change options that every page reads, so they run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The started site (./start.sh) and its database, as the tests use them.</summary>
Public Module Sitio

    Public Const Url As String = "http://127.0.0.1:8080/"
    Private Const Conexion As String = "Data Source=127.0.0.1,1433;Initial Catalog=app;User ID=app;Password=app"

    Public Function Valor(ByVal Sql As String, ByVal ParamArray Parametros() As Object) As Object
        Using cn As New SqlConnection(Conexion), cmd As New SqlCommand(Sql, cn)
            For i As Integer = 0 To Parametros.Length - 2 Step 2
                cmd.Parameters.AddWithValue(Parametros(i), Parametros(i + 1))
            Next
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Sets an option of OPCIONES; Nothing removes it.</summary>
    Public Sub Opcion(ByVal Clave As String, ByVal Dato As String)
        Valor("DELETE FROM [OPCIONES] WHERE [CLAVE] = @C", "@C", Clave)
        If Dato IsNot Nothing Then Valor("INSERT INTO [OPCIONES] ([CLAVE], [VALOR]) VALUES (@C, @V)", "@C", Clave, "@V", Dato)
    End Sub

    ''' <summary>A request in a session of its own, following redirects.</summary>
    Public Function Pedir(ByVal Ruta As String) As HttpResponseMessage
        Dim cliente As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})
        Return cliente.GetAsync(Url & Ruta).Result
    End Function

    Public Function Texto(ByVal Ruta As String) As String
        Return Pedir(Ruta).Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>The file name (UTF-8) that the answer is sent as; Nothing when it is no download.</summary>
    Public Function Fichero(ByVal r As HttpResponseMessage) As String
        If r.Content.Headers.ContentDisposition Is Nothing Then Return Nothing
        Dim nombre As String = r.Content.Headers.ContentDisposition.FileName.Trim(""""c)
        Return Text.Encoding.UTF8.GetString(Text.Encoding.GetEncoding(28591).GetBytes(nombre))
    End Function

    Public Function Q(ByVal s As String) As String
        Return Uri.EscapeDataString(s)
    End Function

    ''' <summary>The cells of the workbook's first sheet, row by row, as text.</summary>
    Public Function Celdas(ByVal Libro As Byte()) As List(Of String())
        Dim hoja As NPOI.SS.UserModel.ISheet = New XSSFWorkbook(New MemoryStream(Libro)).GetSheetAt(0)
        Dim l As New List(Of String())
        For r As Integer = 0 To hoja.LastRowNum
            l.Add(hoja.GetRow(r).Cells.Select(Function(c) c.ToString()).ToArray())
        Next
        Return l
    End Function

    Public Function Docx(ByVal ParamArray Parrafos() As String) As Byte()
        Dim doc As New XWPFDocument()
        For Each p As String In Parrafos
            doc.CreateParagraph().CreateRun().SetText(p)
        Next
        Dim ms As New MemoryStream()
        doc.Write(ms)
        Return ms.ToArray()
    End Function

    ''' <summary>The document in the Word 97-2003 format, made by LibreOffice.</summary>
    Public Function Doc97(ByVal Datos As Byte()) As Byte()
        Dim carpeta As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(carpeta)
        File.WriteAllBytes(Path.Combine(carpeta, "d.docx"), Datos)
        Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("soffice", "-env:UserInstallation=file://" & carpeta & "/libreoffice --headless --convert-to doc --outdir " & carpeta & " " & carpeta & "/d.docx") With {.UseShellExecute = False}).WaitForExit()
        Return File.ReadAllBytes(Path.Combine(carpeta, "d.doc"))
    End Function

    Public Function TextoDocx(ByVal Datos As Byte()) As String
        Return String.Join(vbLf, New XWPFDocument(New MemoryStream(Datos)).Paragraphs.Select(Function(p) p.Text))
    End Function

End Module
