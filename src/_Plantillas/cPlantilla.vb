Imports System.Text.RegularExpressions
Imports NPOI.XWPF.UserModel
Imports _Apunte
Imports _Comunes

Namespace _Plantillas.cPlantillas

    ''' <summary>
    ''' Templates filled with a form's record: each [FIELD] is replaced by that field's value. Word
    ''' documents go through NPOI's XWPF (Word 97-2003 ones made .docx by LibreOffice first), PDF through
    ''' LibreOffice.
    ''' </summary>
    Public Class cPlantilla

        Private ReadOnly pCom As cComunArea
        Private pFormato As String = String.Empty
        Private pFormulario As cCatalogFormulario = Nothing
        Private pMensajeCarga As String = String.Empty

        Public Sub New(ByVal cCom As cComunArea)
            pCom = cCom
        End Sub

        ''' <summary>Writes the template of that row to Ruta; its file name gives the format.</summary>
        Public Sub LeerFicheroDesdeBD(ByVal Ruta As String, ByVal Tabla As String, ByVal Columna As String, ByVal ColumnaId As String, ByVal Id As String)
            Dim columnaNombre As String = Columna.ToUpper().Replace("DATOS", String.Empty)
            Dim cs As New cSelect_(pCom.BaseDatos, "SELECT [" & columnaNombre & "], [" & Columna & "] FROM [" & Tabla & "] WHERE [" & ColumnaId & "] = @ID", "@ID", Id)
            pFormato = IO.Path.GetExtension(cs.Campo(0).ToString()).TrimStart("."c).ToUpper()
            IO.File.WriteAllBytes(Ruta, CType(cs.Campo(1), Byte()))
        End Sub

        ''' <summary>The form with that record loaded; Nothing and a message when it can't be.</summary>
        Public Function Cargarformulario(ByVal NombreFormulario As String, ByVal IdRegistro As String, ByRef Mensaje As String) As cCatalogFormulario
            Try
                Dim f As New cCatalogFormulario(pCom)
                If Not f.LoadXNombre(NombreFormulario) Then
                    Mensaje = pCom.GetWord("¬No existe el formulario") & " " & NombreFormulario
                    pMensajeCarga = Mensaje
                    Return Nothing
                End If
                f.CargarEstructuraFormulario()
                f.CargarDatosDelformularioXId(IdRegistro)
                pFormulario = f
                Return f
            Catch ex As Exception
                Mensaje = ex.Message
                pMensajeCarga = Mensaje
                Return Nothing
            End Try
        End Function

        Private Function Reemplazar(ByVal Texto As String) As String
            If pFormulario Is Nothing Then Throw New Exception(pMensajeCarga)
            Return Regex.Replace(Texto, "\[([^\[\]]+)\]", Function(m As Match) If(pFormulario.CamposFormulario.Contains(m.Groups(1).Value), CType(pFormulario.CamposFormulario(m.Groups(1).Value), cCatalogProcesoCampo).MiDatoProceso.GetValor(cDatoProceso.eModoSqlValue.Valor), m.Value))
        End Function

        ''' <summary>Fills a text template; the result is Ruta.FORMAT.</summary>
        Public Function buscarReemplazarFICHEROPLANO(ByVal Ruta As String, ByVal IdRegistro As String, ByRef Mensaje As String) As Boolean
            Try
                IO.File.WriteAllText(Ruta & "." & pFormato, Reemplazar(IO.File.ReadAllText(Ruta)))
                Return True
            Catch ex As Exception
                Mensaje = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>Fills a Word template; the result is Ruta.FORMAT, and Ruta.PDF when the page asks for PDF.</summary>
        Public Function buscarReemplazarDOCUMENTOSWORD(ByVal cCom As cComunArea, ByVal Ruta As String, ByVal IdRegistro As String, ByRef Mensaje As String) As Boolean
            Try
                Dim doc As XWPFDocument = AbrirWord(IO.File.ReadAllBytes(Ruta), Ruta)
                Dim parrafos As New List(Of XWPFParagraph)(doc.Paragraphs)
                For Each t As XWPFTable In doc.Tables
                    For Each fila As XWPFTableRow In t.Rows
                        For Each celda As XWPFTableCell In fila.GetTableCells()
                            parrafos.AddRange(celda.Paragraphs)
                        Next
                    Next
                Next
                For Each p As XWPFParagraph In parrafos
                    Dim texto As String = Reemplazar(p.Text)
                    If texto = p.Text Then Continue For
                    While p.Runs.Count > 1
                        p.RemoveRun(1)
                    End While
                    p.Runs(0).SetText(texto, 0)
                Next
                Dim salida As String = Ruta & "." & pFormato
                Using fs As IO.FileStream = IO.File.Create(salida)
                    doc.Write(fs)
                End Using
                If HttpContext.Current.Request.QueryString("PDF") = "1" Then Convertir(salida, Ruta & ".PDF", "pdf")
                Return True
            Catch ex As Exception
                Mensaje = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Appends the Word documents (empty entries skipped) into one, in order, written to
        ''' RutaTmp &amp; Nombre &amp; ".doc" (".pdf" with PDF=1); returns its bytes.
        ''' </summary>
        Public Function UnirDocumentos(ByVal Documentos As Byte()(), ByVal PDF As String, ByVal RutaTmp As String, ByVal Nombre As String, ByVal Salida As String, ByVal cCom As cComunArea, ByVal IdSesion As String) As Byte()
            Dim final As XWPFDocument = Nothing
            For i As Integer = 0 To Documentos.Length - 1
                Dim d As Byte() = Documentos(i)
                If d Is Nothing OrElse d.Length = 0 Then Continue For
                Dim doc As XWPFDocument = AbrirWord(d, RutaTmp & IdSesion & "-" & i & ".doc")
                If final Is Nothing Then
                    final = doc
                    Continue For
                End If
                For Each p As XWPFParagraph In doc.Paragraphs
                    final.CreateParagraph().CreateRun().SetText(p.Text)
                Next
            Next
            Dim ruta As String = RutaTmp & Nombre & ".doc"
            Using fs As IO.FileStream = IO.File.Create(ruta)
                final.Write(fs)
            End Using
            If PDF = "1" Then
                Convertir(ruta, RutaTmp & Nombre & ".pdf", "pdf")
                ruta = RutaTmp & Nombre & ".pdf"
            End If
            Return ConvertirFicheroEnRutaTemporalEnBinario(ruta, cCom)
        End Function

        Public Function ConvertirFicheroEnRutaTemporalEnBinario(ByVal Ruta As String, ByVal cCom As cComunArea) As Byte()
            Return IO.File.ReadAllBytes(Ruta)
        End Function

        ' XWPF reads only OOXML, a zip that starts with "PK": anything else (Word 97-2003) is written to
        ' Ruta and turned into .docx by LibreOffice first, with the filter of Word 2007, whose paragraph
        ' alignments XWPF knows (the default docx filter writes "start").
        Private Shared Function AbrirWord(ByVal Datos As Byte(), ByVal Ruta As String) As XWPFDocument
            If Datos.Length < 2 OrElse Datos(0) <> AscW("P"c) OrElse Datos(1) <> AscW("K"c) Then
                IO.File.WriteAllBytes(Ruta, Datos)
                Convertir(Ruta, Ruta & ".docx", "docx:MS Word 2007 XML")
                Datos = IO.File.ReadAllBytes(Ruta & ".docx")
            End If
            Return New XWPFDocument(New IO.MemoryStream(Datos))
        End Function

        ' Formato is LibreOffice's target, extension[:filter]. It writes <name without extension>.<extension>
        ' beside the document; that is moved to Destino.
        Private Shared Sub Convertir(ByVal Documento As String, ByVal Destino As String, ByVal Formato As String)
            Dim carpeta As String = IO.Path.GetDirectoryName(Documento)
            Dim pi As New Diagnostics.ProcessStartInfo("soffice", "-env:UserInstallation=file://" & carpeta & "/libreoffice --headless --convert-to """ & Formato & """ --outdir """ & carpeta & """ """ & Documento & """")
            pi.UseShellExecute = False
            Using p As Diagnostics.Process = Diagnostics.Process.Start(pi)
                p.WaitForExit()
            End Using
            Dim generado As String = IO.Path.Combine(carpeta, IO.Path.GetFileNameWithoutExtension(Documento) & "." & Formato.Split(":"c)(0))
            If generado <> Destino Then
                IO.File.Delete(Destino)
                IO.File.Move(generado, Destino)
            End If
        End Sub

    End Class

End Namespace
