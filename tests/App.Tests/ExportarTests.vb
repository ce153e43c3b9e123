''' <summary>WFCampoForm2Excel.aspx and WFListaActividadesXLS.aspx.</summary>
Public Class ExportarTests

    ''' <summary>
    ''' Clearing both options leaves the default export mode in force. Orders, lines, form catalogue
    ''' rows 50 and 51, and activities are then rebuilt, and ESTADO_LISTA is set to abierta.
    ''' </summary>
    Public Sub New()
        Opcion("CONFIG_EXPORT_XLS_MODO", Nothing)
        Opcion("PRUEBAS_EXPORTAR_EXCEL", Nothing)
        Valor("DROP TABLE IF EXISTS [T_PEDIDO]")
        Valor("DROP TABLE IF EXISTS [T_LINEA]")
        Valor("CREATE TABLE [T_PEDIDO] ([ID] INTEGER PRIMARY KEY, [CLIENTE] NVARCHAR(50))")
        Valor("CREATE TABLE [T_LINEA] ([ID] INTEGER PRIMARY KEY, [IDPEDIDO] INTEGER, [PRODUCTO] NVARCHAR(50), [CANTIDAD] INTEGER)")
        Valor("INSERT INTO [T_PEDIDO] ([ID], [CLIENTE]) VALUES (5, 'Ana')")
        Valor("INSERT INTO [T_LINEA] ([ID], [IDPEDIDO], [PRODUCTO], [CANTIDAD]) VALUES (1, 5, 'Tornillo', 10), (2, 6, 'Otro', 1), (3, 5, 'Tuerca', 20)")
        Valor("DELETE FROM [_USB_CATCAMPOS] WHERE [IDFORMULARIO] IN (50, 51)")
        Valor("DELETE FROM [_USB_CATFORMULARIOS] WHERE [ID] IN (50, 51)")
        Valor("INSERT INTO [_USB_CATFORMULARIOS] ([ID], [NOMBRE], [TITULO], [TABLA]) VALUES (50, 'Pedido', 'Pedido', 'T_PEDIDO'), (51, 'Linea', 'Líneas: del pedido', 'T_LINEA')")
        ' The Lineas field of form 50 points to subform Linea through column IDPEDIDO. Subform
        ' fields are inserted with ORDEN 2 before ORDEN 1, so the expected header shows that
        ' columns follow ORDEN, not insertion order.
        Valor("INSERT INTO [_USB_CATCAMPOS] ([IDFORMULARIO], [NOMBRE], [COLUMNA], [TITULO], [ORDEN], [SUBFORMULARIO], [COLUMNAPADRE]) VALUES " &
              "(50, 'Cliente', 'CLIENTE', 'Cliente', 1, NULL, NULL), (50, 'Lineas', 'LINEAS', 'Líneas', 2, 'Linea', 'IDPEDIDO'), " &
              "(51, 'Cantidad', 'CANTIDAD', 'Cantidad', 2, NULL, NULL), (51, 'Producto', 'PRODUCTO', 'Producto', 1, NULL, NULL)")
        Valor("DROP TABLE IF EXISTS [T_ACTIVIDAD]")
        Valor("CREATE TABLE [T_ACTIVIDAD] ([ID] INTEGER PRIMARY KEY, [NOMBRE] NVARCHAR(50), [ESTADO] NVARCHAR(50))")
        Valor("INSERT INTO [T_ACTIVIDAD] ([ID], [NOMBRE], [ESTADO]) VALUES (1, 'b', 'abierta'), (2, 'a', 'abierta'), (3, 'c', 'cerrada'), (4, 'd', 'abierta')")
        Opcion("ESTADO_LISTA", "abierta")
    End Sub

    <Fact>
    Public Sub ElSubformularioSeExportaComoXlsx()
        ' Exports the lines of order 5. The file name is the subform title without its colon, the
        ' header comes from field titles, and the line of order 6 is left out. Here cform is
        ' lowercase, while the other tests use LINEAS.
        Dim r = Pedir("WFCampoForm2Excel.aspx?form=Pedido&Id=5&cform=lineas")
        Assert.Equal("Líneas del pedido.xlsx", Fichero(r))
        Dim filas = Celdas(r.Content.ReadAsByteArrayAsync().Result)
        Assert.Equal({"Producto|Cantidad", "Tornillo|10", "Tuerca|20"}, filas.Select(Function(f) String.Join("|", f)))

        Dim sql = Pedir("Inicio.aspx?ir=WFCampoForm2Excel.aspx&code=REJILLA&sql=" & Q("SELECT [PRODUCTO] FROM [T_LINEA] WHERE [ID] = 2") & "&form=Pedido&Id=5&cform=LINEAS")
        Assert.Equal({"Producto|Cantidad", "Otro"}, Celdas(sql.Content.ReadAsByteArrayAsync().Result).Select(Function(f) String.Join("|", f)))
    End Sub

    <Fact>
    Public Sub EnModoXlsSeContestaLaTablaHtml()
        ' In xls mode the answer is an HTML table sent under an .xls name instead of a workbook,
        ' and it carries no ButtonDisplayExcel control.
        Opcion("CONFIG_EXPORT_XLS_MODO", "xls")
        Dim r = Pedir("WFCampoForm2Excel.aspx?form=Pedido&Id=5&cform=LINEAS")
        Assert.Equal("Líneas del pedido.xls", Fichero(r))
        Assert.Matches("<th>Producto</th><th>Cantidad</th>\s*</tr><tr[^>]*><td>Tornillo</td><td>10</td>", r.Content.ReadAsStringAsync().Result)
        Assert.DoesNotContain("ButtonDisplayExcel", r.Content.ReadAsStringAsync().Result)

        ' name=Lista names the file. Without SqlCond every activity comes back ordered by ID, so b
        ' (ID 1) is the first row.
        Dim lista = Pedir("Inicio.aspx?ir=WFListaActividadesXLS.aspx&NodeTag=L2&name=Lista&SqL4Select=" & Q("SELECT [NOMBRE] FROM [T_ACTIVIDAD]") & "&SqlOrden=ID")
        Assert.Equal("Lista.xls", Fichero(lista))
        Assert.Matches("<tr class="" PWTableHeader print ""><th>NOMBRE</th>\s*</tr><tr class="" PWTableRow PWTableRow1 ""><td>b</td>", lista.Content.ReadAsStringAsync().Result)
    End Sub

    <Fact>
    Public Sub SinDatosOFormularioDesconocidoSeDiceQueFalta()
        ' A request without Id gives the missing-data text. An unknown form name is reported with
        ' the Id in brackets.
        Assert.Equal("Faltan datos de la plantilla excel o del formulario", Texto("WFCampoForm2Excel.aspx?form=Pedido&cform=LINEAS"))
        Assert.Equal("Se ha producido un Error al cargar el formulario Nada(5)", Texto("WFCampoForm2Excel.aspx?form=Nada&Id=5&cform=LINEAS"))

        Dim logs As Long = CLng(Valor("SELECT COUNT(*) FROM [_USB_LOG]"))
        ' A query on a missing table returns the database error text and writes exactly one log
        ' row.
        Assert.Contains("NO_EXISTE", Texto("Inicio.aspx?ir=WFCampoForm2Excel.aspx&code=MAL&sql=" & Q("SELECT * FROM [NO_EXISTE]") & "&form=Pedido&Id=5&cform=LINEAS"))
        Assert.Equal(logs + 1, CLng(Valor("SELECT COUNT(*) FROM [_USB_LOG]")))
    End Sub

    <Fact>
    Public Sub LaListaSeExportaConSusVariablesUnaVez()
        ' {{ESTADO_LISTA}} in SqlCond is filled from the option, so only rows 1, 2 and 4 (abierta)
        ' remain. Ordered by NOMBRE, they come out as a, b, d.
        Dim ruta As String = "Inicio.aspx?ir=WFListaActividadesXLS.aspx&NodeTag=L1&SqL4Select=" & Q("SELECT [ID], [NOMBRE] FROM [T_ACTIVIDAD]") &
                            "&SqlCond=" & Q("[ESTADO] = {{ESTADO_LISTA}}") & "&SqlOrden=NOMBRE"
        ' One client keeps its cookies, so the second request below runs in the same session as
        ' the first.
        Dim cliente As New Net.Http.HttpClient(New Net.Http.HttpClientHandler With {.CookieContainer = New Net.CookieContainer})
        Dim r = cliente.GetAsync(Url & ruta).Result
        ' Without name the file is called Datos, and in the default mode it is an xlsx workbook.
        Assert.Equal("Datos.xlsx", Fichero(r))
        Assert.Equal({"ID|NOMBRE", "2|a", "1|b", "4|d"}, Celdas(r.Content.ReadAsByteArrayAsync().Result).Select(Function(f) String.Join("|", f)))

        ' The second request in the same session carries no query parameters. It returns no
        ' download, only an empty DivListaActividades.
        Dim otra = cliente.GetAsync(Url & "WFListaActividadesXLS.aspx?NodeTag=L1").Result
        Assert.Null(Fichero(otra))
        Assert.Matches("<div id=""DivListaActividades""></div>", otra.Content.ReadAsStringAsync().Result)
    End Sub

End Class
