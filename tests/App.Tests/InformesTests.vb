''' <summary>WFReport.aspx and xls_WFJReport.aspx.</summary>
Public Class InformesTests

    ''' <summary>
    ''' ventas returns two rows built with UNION ALL, and vacio returns one constant row.
    ''' </summary>
    Public Sub New()
        Valor("DELETE FROM [_USB_CATINFORMES] WHERE [NOMBRE] IN ('ventas', 'vacio')")
        Valor("INSERT INTO [_USB_CATINFORMES] ([NOMBRE], [TITULO], [SQL]) VALUES ('ventas', 'Ventas del mes', @S), ('vacio', 'Vacío', 'SELECT 1 AS [X]')",
              "@S", "SELECT 'Ana' AS [CLIENTE], 10 AS [IMPORTE] UNION ALL SELECT 'Luis', 25")
    End Sub

    <Fact>
    Public Sub ElVisorMuestraLasFilasDelInforme()
        ' The page title comes from TITULO. The viewer div is 2 pixels smaller than w and h, so
        ' 800 by 600 gives 798 by 598.
        Dim html As String = Texto("WFReport.aspx?info=ventas&w=800&h=600")
        Assert.Matches("<title>\s*Ventas del mes\s*</title>", html)
        Assert.Contains("<div id=""MiReportViewer"" style=""height:598px;width:798px;"">", html)
        Assert.Contains("<tr><td>Ana</td><td>10</td></tr><tr><td>Luis</td><td>25</td></tr>", html)

        ' Through Inicio.aspx the report is named by informe instead of info.
        Assert.Contains("<td>Luis</td>", Texto("Inicio.aspx?ir=WFReport.aspx&identif=9&informe=ventas"))
    End Sub

    <Fact>
    Public Sub SinInformeOConUnoDesconocidoSeAlerta()
        ' With no report named, the error is alerted and the viewer div is hidden.
        Dim html As String = Texto("WFReport.aspx")
        Assert.Contains("alert('Error al generar el informe:Faltan datos para generar el informe');", html)
        Assert.Contains("<div id=""MiReportViewer"" style=""display:none;"">", html)
        Assert.Contains("alert('No existe el informe nada');", Texto("WFReport.aspx?info=nada"))
    End Sub

    <Fact>
    Public Sub LaPaginaJasperLlevaElScriptConLosDatos()
        Dim html As String = Texto("xls_WFJReport.aspx?us=juan&ps=" & Q("p'1") & "&rinf=" & Q("/informes/ventas") & "&info=ventas")
        Assert.Matches("<title>\s*Ventas del mes\s*</title>", html)
        Assert.Contains("src=""/jasperserver-pro/client/visualize.js""", html)
        Assert.Contains("name: 'juan',", html)
        Assert.Contains("password: 'p\u00271',", html)
        Assert.Contains("resource: '/informes/ventas',", html)
        ' exp is a yyyyMMddHHmmss time that must fall in the five minutes ending eight hours from
        ' now.
        Dim fecha As Date = Date.ParseExact(Text.RegularExpressions.Regex.Match(html, "exp=(\d{14})").Groups(1).Value, "yyyyMMddHHmmss", Nothing)
        Assert.InRange(fecha, Date.Now.AddHours(8).AddMinutes(-5), Date.Now.AddHours(8))
    End Sub

End Class
