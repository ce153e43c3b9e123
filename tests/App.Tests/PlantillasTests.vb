''' <summary>xls_WFPlantillas.aspx and xls_UnirDocumentos.aspx, in a session made by Inicio.aspx.</summary>
Public Class PlantillasTests

    ''' <summary>
    ''' Seeds client 7, form Cliente (60) with fields NOMBRE and CIUDAD, template 1 as docx and
    ''' template 2 as plain text, document 1, and a DOCS AGENDA table whose name contains a space.
    ''' </summary>
    Public Sub New()
        Valor("DROP TABLE IF EXISTS [T_CLIENTE]")
        Valor("CREATE TABLE [T_CLIENTE] ([ID] INTEGER PRIMARY KEY, [NOMBRE] NVARCHAR(50), [CIUDAD] NVARCHAR(50))")
        Valor("INSERT INTO [T_CLIENTE] ([ID], [NOMBRE], [CIUDAD]) VALUES (7, 'Ana Pérez', 'Soria')")
        Valor("DELETE FROM [_USB_CATCAMPOS] WHERE [IDFORMULARIO] = 60")
        Valor("DELETE FROM [_USB_CATFORMULARIOS] WHERE [ID] = 60")
        Valor("INSERT INTO [_USB_CATFORMULARIOS] ([ID], [NOMBRE], [TITULO], [TABLA]) VALUES (60, 'Cliente', 'Cliente', 'T_CLIENTE')")
        Valor("INSERT INTO [_USB_CATCAMPOS] ([IDFORMULARIO], [NOMBRE], [COLUMNA], [TITULO], [ORDEN]) VALUES (60, 'Nombre', 'NOMBRE', 'Nombre', 1), (60, 'Ciudad', 'CIUDAD', 'Ciudad', 2)")
        Valor("DELETE FROM [_USB_CATPLANTILLAS]")
        ' The docx markers mix case, [nombre] and [Ciudad], while the text template uses
        ' uppercase. [Otro] names no field, and the test expects it left as it is.
        Valor("INSERT INTO [_USB_CATPLANTILLAS] ([ID], [PLANTILLA], [PLANTILLADATOS]) VALUES (1, 'carta.docx', @D), (2, 'carta.txt', @T)",
              "@D", Docx("Estimada [nombre]:", "Su ciudad es [Ciudad]. [Otro] queda."), "@T", Text.Encoding.UTF8.GetBytes("[NOMBRE] vive en [CIUDAD]"))
        Valor("DELETE FROM [_USB_CATDOCUMENTOS]")
        Valor("INSERT INTO [_USB_CATDOCUMENTOS] ([ID], [NOMBRE]) VALUES (1, 'Anexo')")
        ' A table whose name needs brackets, with groups named by text.
        Valor("DROP TABLE IF EXISTS [DOCS AGENDA]")
        Valor("CREATE TABLE [DOCS AGENDA] ([ID] INTEGER PRIMARY KEY, [AGENDA] INTEGER, [GRUPO] NVARCHAR(20), [TIPODOCUMENTO] INTEGER, [DOCUMENTO] NVARCHAR(255), [DOCUMENTODATOS] BLOB)")
        ' Both rows share AGENDA 3 and group Anexos. Row 2 starts with no document and later
        ' receives the joined result.
        Valor("INSERT INTO [DOCS AGENDA] VALUES (1, 3, 'Anexos', 1, 'c.docx', @C), (2, 3, 'Anexos', 1, NULL, NULL)", "@C", Docx("tercero"))
    End Sub

    ''' <summary>
    ''' Asks Inicio.aspx for template Id on record Registro of form Cliente, with idDoc 1 and output
    ''' name Carta. Resto adds the PDF or Salida options.
    ''' </summary>
    Private Shared Function Plantilla(ByVal Id As Integer, ByVal Registro As Integer, ByVal Resto As String) As Net.Http.HttpResponseMessage
        Return Pedir("Inicio.aspx?ir=xls_WFPlantillas.aspx&idPlantilla=" & Id & "&nbFormulario=Cliente&idRegistroForm=" & Registro & "&idDoc=1&nbDocSalida=Carta" & Resto)
    End Function

    <Fact>
    Public Sub UnaPlantillaWordSeRellenaConElRegistro()
        Dim r = Plantilla(1, 7, "")
        ' The output takes the template's extension in uppercase: carta.docx gives Carta.DOCX and
        ' carta.txt gives Carta.TXT.
        Assert.Equal("Carta.DOCX", Fichero(r))
        Assert.Equal("Estimada Ana Pérez:" & vbLf & "Su ciudad es Soria. [Otro] queda.", TextoDocx(r.Content.ReadAsByteArrayAsync().Result))

        Dim txt = Plantilla(2, 7, "")
        Assert.Equal("Carta.TXT", Fichero(txt))
        Assert.Equal("Ana Pérez vive en Soria", txt.Content.ReadAsStringAsync().Result)
    End Sub

    <Fact>
    Public Sub ConPDFSeContestaUnPdfConLosDatos()
        Dim r = Plantilla(1, 7, "&PDF=1")
        Assert.Equal("Carta.PDF", Fichero(r))
        Dim ruta As String = IO.Path.GetTempFileName()
        IO.File.WriteAllBytes(ruta, r.Content.ReadAsByteArrayAsync().Result)
        ' The PDF is read back as text by pdftotext, whose "-" argument sends the text to standard
        ' output.
        Dim p = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("pdftotext", ruta & " -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Assert.Contains("Su ciudad es Soria.", p.StandardOutput.ReadToEnd())
    End Sub

    <Fact>
    Public Sub ConSalida0ElTextoSeGuardaEnLaFila()
        ' With Salida=0 the result is stored instead of sent. Row 1 of DOCS AGENDA receives the
        ' text, and its DOCUMENTO becomes the output name.
        Plantilla(2, 7, "&Salida=0&nbTablaSalida=" & Q("DOCS AGENDA") & "&nbColDatosSalida=DOCUMENTODATOS")
        Assert.Equal("Carta.TXT", Valor("SELECT [DOCUMENTO] FROM [DOCS AGENDA] WHERE [ID] = 1"))
        Assert.Equal("Ana Pérez vive en Soria", Text.Encoding.UTF8.GetString(Valor("SELECT [DOCUMENTODATOS] FROM [DOCS AGENDA] WHERE [ID] = 1")))
    End Sub

    <Fact>
    Public Sub UnRegistroQueNoEstaSeDiceEnElMensaje()
        ' Record 99 is missing, so no file is sent and the mensaje div names both the record and
        ' the form.
        Dim r = Plantilla(1, 99, "")
        Assert.Null(Fichero(r))
        Assert.Matches("<div id=""mensaje"">No existe el registro 99 del formulario Cliente</div>", r.Content.ReadAsStringAsync().Result)
    End Sub

    <Fact>
    Public Sub LosDocumentosWordDelGrupoSeUnenEnOrden()
        Valor("DELETE FROM [WF_PROCESO_69_DOCUMENTOS]")
        ' Group 1 holds a.doc in Word 97 format (ORDEN 1), b.DOCX (ORDEN 2) and a one-byte text
        ' file. The expected join, primero then segundo, follows ORDEN and contains neither the
        ' text file nor the group 2 document.
        Valor("INSERT INTO [WF_PROCESO_69_DOCUMENTOS] ([IDAGENDA], [GRUPO], [ORDEN], [TIPODOCUMENTO], [DOCUMENTO], [DOCUMENTODATOS]) VALUES " &
              "(3, 1, 2, 1, 'b.DOCX', @B), (3, 1, 1, 1, 'a.doc', @A), (3, 1, 3, 1, 'nota.txt', @T), (3, 2, 4, 1, 'otro.docx', @O)",
              "@A", Doc97(Docx("primero")), "@B", Docx("segundo"), "@T", New Byte() {65}, "@O", Docx("otro grupo"))
        Dim r = Pedir("Inicio.aspx?ir=xls_UnirDocumentos.aspx&idAgenda=3&nbColId=IDAGENDA&nbTablaDocs=WF_PROCESO_69_DOCUMENTOS&nbColBinario=DOCUMENTODATOS" &
                      "&nbColGrupoDocs=GRUPO&idGrupoDocs=1&ordenDocs=ORDEN&nbDocSalida=Unido")
        ' The joined file is named .doc, yet the test reads its paragraphs back with the docx
        ' reader.
        Assert.Equal("Unido.doc", Fichero(r))
        Assert.Equal("primero" & vbLf & "segundo", TextoDocx(r.Content.ReadAsByteArrayAsync().Result))
    End Sub

    <Fact>
    Public Sub ConSalida0LaUnionSeGuardaEnLaFilaDeLaTablaQueSeNombra()
        ' The group is given as text (Anexos) and the id column as AGENDA. Only row 1 has data, so
        ' the join holds tercero and is saved into row 2 named by idFilaDocFinal, with DOCUMENTO
        ' set to Final.doc.
        Dim r = Pedir("Inicio.aspx?ir=xls_UnirDocumentos.aspx&idAgenda=3&nbColId=AGENDA&nbTablaDocs=" & Q("DOCS AGENDA") & "&nbColBinario=DOCUMENTODATOS&nbColGrupoDocs=GRUPO" &
                      "&idGrupoDocs=Anexos&ordenDocs=DOCUMENTO&nbDocSalida=Final&Salida=0&nbTablaSalida=" & Q("DOCS AGENDA") & "&nbColGuardarDocFinal=DOCUMENTODATOS&idFilaDocFinal=2")
        Assert.Equal(Net.HttpStatusCode.OK, r.StatusCode)
        Assert.Equal("Final.doc", Valor("SELECT [DOCUMENTO] FROM [DOCS AGENDA] WHERE [ID] = 2"))
        Assert.Equal("tercero", TextoDocx(Valor("SELECT [DOCUMENTODATOS] FROM [DOCS AGENDA] WHERE [ID] = 2")))
    End Sub

    <Fact>
    Public Sub SinSesionLaUnionContestaElError()
        ' Called directly, without the session Inicio.aspx sets up, the page answers status 500
        ' with its error text.
        Dim r = Pedir("xls_UnirDocumentos.aspx?idAgenda=3")
        Assert.Equal(Net.HttpStatusCode.InternalServerError, r.StatusCode)
        Assert.Equal("Problema Uniendo: cCom es nothing", r.Content.ReadAsStringAsync().Result)
    End Sub

End Class
