''' <summary>WFSGExcel.aspx, reached through Inicio.aspx, and WFReport's Reporting2Extension.</summary>
Public Class ConsultaTests

    ''' <summary>
    ''' Builds the request that reaches WFSGExcel.aspx through Inicio.aspx, with the SQL escaped
    ''' into the query string. Pedir uses a fresh cookie session for each call, so no state carries
    ''' over between calls.
    ''' </summary>
    Private Shared Function Exportar(ByVal Sql As String) As Net.Http.HttpResponseMessage
        Return Pedir("Inicio.aspx?ir=WFSGExcel.aspx&sql=" & Q(Sql))
    End Function

    ''' <summary>
    ''' xUnit creates a new instance for each test, so the table is dropped and refilled with rows 1
    ''' 'uno' and 2 'dos' before every test. The count check after the update relies on this.
    ''' </summary>
    Public Sub New()
        Valor("DROP TABLE IF EXISTS [T_CONSULTA]")
        Valor("CREATE TABLE [T_CONSULTA] ([ID] INTEGER, [NOMBRE] NVARCHAR(50))")
        Valor("INSERT INTO [T_CONSULTA] ([ID], [NOMBRE]) VALUES (1, 'uno'), (2, 'dos')")
    End Sub

    <Fact>
    Public Sub CadaResultadoEsUnaTablaConNumerosYTextos()
        ' Two statements give two result sets, and the test expects one table for each. Numbers
        ' sit in a solid-bordered cell, and text gets the mso-number-format text style.
        Dim r = Exportar("SELECT [ID], [NOMBRE] FROM [T_CONSULTA] ORDER BY [ID]; SELECT 2.5 AS [PRECIO]")
        Dim html As String = r.Content.ReadAsStringAsync().Result
        Assert.Equal("Selector.xls", Fichero(r))
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(html, "<table").Count)
        Assert.Matches(">ID</td><td[^>]*>NOMBRE</td>", html)
        Assert.Matches("<td style=""border-style:solid;[^>]*>2</td><td style=""mso-number-format:\\@;;[^>]*>dos</td>", html)
        Assert.Matches("<td style=""border-style:solid;[^>]*>2.5</td>", html)
    End Sub

    <Fact>
    Public Sub LoQueCambiaLaConsultaSeDeshace()
        ' The following SELECT sees the update, yet a separate connection counts 0 changed rows
        ' afterwards, so the page is expected to roll the change back.
        Dim html As String = Exportar("UPDATE [T_CONSULTA] SET [NOMBRE] = 'cambiado'; SELECT [NOMBRE] FROM [T_CONSULTA]").Content.ReadAsStringAsync().Result
        Assert.Contains(">cambiado</td>", html)
        Assert.Equal(0L, Valor("SELECT COUNT(*) FROM [T_CONSULTA] WHERE [NOMBRE] = 'cambiado'"))
    End Sub

    <Fact>
    Public Sub SinFilasOConErrorAlertaYNoExporta()
        Dim r = Exportar("SELECT [ID] FROM [T_CONSULTA] WHERE [ID] = 0")
        Assert.Null(Fichero(r))
        Assert.Contains("alert('La búsqueda no ha producido ningún resultado');", r.Content.ReadAsStringAsync().Result)

        ' Counting log rows before and after shows that a failing query adds exactly one row to
        ' _USB_LOG.
        Dim logs As Long = CLng(Valor("SELECT COUNT(*) FROM [_USB_LOG]"))
        Assert.Contains("alert('", Exportar("SELECT * FROM [NO_EXISTE]").Content.ReadAsStringAsync().Result)
        Assert.Equal(logs + 1, CLng(Valor("SELECT COUNT(*) FROM [_USB_LOG]")))

        ' Opened directly, without Inicio.aspx or a query, the page answers with no table.
        Assert.DoesNotContain("<table", Texto("WFSGExcel.aspx"))
    End Sub

    <Fact>
    Public Sub Reporting2ExtensionDaLaExtensionDelTipo()
        Dim p As New WFReport()
        ' Nothing gives an empty string, while padding and letter case are ignored: " Excel " maps
        ' to .xls and "WORD" to .doc.
        Assert.Equal("", p.Reporting2Extension(Nothing))
        Assert.Equal(".xls", p.Reporting2Extension(" Excel "))
        Assert.Equal(".doc", p.Reporting2Extension("WORD"))
        Assert.Equal(".pdf", p.Reporting2Extension("PDF"))
    End Sub

End Class
