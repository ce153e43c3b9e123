Imports System.Text.RegularExpressions
Imports NPOI.XWPF.UserModel
Imports _Apunte
Imports _Comunes

Namespace _Plantillas.cPlantillas

    ''' <summary>
    ''' Templates filled with a form's record: each [FIELD] is replaced by that field's value. Word
    ''' documents go through NPOI's XWPF, PDF through LibreOffice.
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
                Dim doc As XWPFDocument
                Using fs As IO.FileStream = IO.File.OpenRead(Ruta)
                    doc = New XWPFDocument(fs)
                End Using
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
                If HttpContext.Current.Request.QueryString("PDF") = "1" Then ConvertirAPdf(salida, Ruta & ".PDF")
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
            For Each d As Byte() In Documentos
                If d Is Nothing OrElse d.Length = 0 Then Continue For
                Dim doc As New XWPFDocument(New IO.MemoryStream(d))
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
                ConvertirAPdf(ruta, RutaTmp & Nombre & ".pdf")
                ruta = RutaTmp & Nombre & ".pdf"
            End If
            Return ConvertirFicheroEnRutaTemporalEnBinario(ruta, cCom)
        End Function

        Public Function ConvertirFicheroEnRutaTemporalEnBinario(ByVal Ruta As String, ByVal cCom As cComunArea) As Byte()
            Return IO.File.ReadAllBytes(Ruta)
        End Function

        ' LibreOffice writes <name without extension>.pdf beside the document; it is moved to Destino.
        Private Shared Sub ConvertirAPdf(ByVal Documento As String, ByVal Destino As String)
            Dim carpeta As String = IO.Path.GetDirectoryName(Documento)
            Dim pi As New Diagnostics.ProcessStartInfo("soffice", "-env:UserInstallation=file://" & carpeta & "/libreoffice --headless --convert-to pdf --outdir """ & carpeta & """ """ & Documento & """")
            pi.UseShellExecute = False
            Using p As Diagnostics.Process = Diagnostics.Process.Start(pi)
                p.WaitForExit()
            End Using
            Dim generado As String = IO.Path.Combine(carpeta, IO.Path.GetFileNameWithoutExtension(Documento) & ".pdf")
            If generado <> Destino Then
                IO.File.Delete(Destino)
                IO.File.Move(generado, Destino)
            End If
        End Sub

    End Class

End Namespace
