Option Infer Off
Option Explicit On

Imports _Apunte
Imports System.Collections.Specialized
Imports System.Configuration
Imports System.Linq
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports _Comunes.cFicheros
Imports System.Web.UI.WebControls.WebControl
Imports _Comunes
Imports _Comunes.cadenas
Imports _Comunes.LeerxFecha
Imports System.Data.SqlClient
Imports _Comunes.cTrazas
Imports System.Web.HttpContext
Imports System.Web.Configuration
Imports System.Drawing.Printing
Imports Microsoft.Reporting.WebForms
Imports _Comunes.cCtrlUtils
Imports Microsoft.VisualBasic.FileIO

Partial Class xls_WFPlantilla
    Inherits System.Web.UI.Page
    Protected PreferenciasDeUsuario As cPreferenciasDeUsuario = Nothing
    ''' <summary>
    ''' Fills a stored template with one form record's data, then either writes the result into a
    ''' table row or hands it to the user, depending on the Salida query value. Nothing runs unless
    ''' the session holds a cComunArea under VariablesGlobales. The output table, columns and names
    ''' come from the query string, and the template catalogue location comes from OPCIONES. Errors
    ''' are logged and written into the mensaje element.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


        Dim cCom As cComunArea = Session("VariablesGlobales")
        Try
            If cCom IsNot Nothing Then cCom.Log("cCom creada", "traza plantilla", "", "")


            If cCom IsNot Nothing Then

                cCom.Log("cCom no es nula y va a reabrir la conexion de ddbb", "traza plantilla", "", "")

                ' The area comes from the session, so its connection is reopened before the
                ' OPCIONES reads and the template load that follow.
                cCom.Reabrir()

                cCom.Log("ddbb reabierta", "traza plantilla", "", "")


                Dim idPlantilla As String = Request.QueryString("idPlantilla")
                Dim idRegistroForm As String = Request.QueryString("idRegistroForm")
                Dim nbDocSalida As String = Request.QueryString("nbDocSalida")
                Dim nbFormulario As String = Request.QueryString("nbFormulario")
                Dim PDF As String = Request.QueryString("PDF")
                Dim nbTablaSalida As String = Request.QueryString("nbTablaSalida")
                Dim nbColDatosSalida As String = Request.QueryString("nbColDatosSalida")
                Dim idDoc As String = Request.QueryString("idDoc")
                Dim Salida As String = Request.QueryString("Salida")   ''0 decarga fichero  , 1 documento asociado , null muestra el documento

                ' The template catalogue is configured as two OPCIONES rows. The column value
                ' names the binary data column; that name without DATOS is the column holding the
                ' stored file name, as read by ObtenerFormatoArchivo.
                Dim tablaPLantilla As String = New _Comunes.cSelect_(cCom.BaseDatos, "SELECT * FROM OPCIONES WHERE CLAVE='CATALOGO_PLANTILLA_TABLA'").Campo("valor").ToString
                Dim columnaPLantilla As String = New _Comunes.cSelect_(cCom.BaseDatos, "SELECT * FROM OPCIONES WHERE CLAVE='CATALOGO_PLANTILLA_COLUMNA'").Campo("valor").ToString

                Dim pathFicherosTemporales As String
                Dim formatoPlantilla As String
                Dim infoformulario As cCatalogFormulario
                Dim mensaje1 As String

                cCom.Log("Obtener ruta de ficheros temporales", "traza plantilla", "", "")
                pathFicherosTemporales = cUtilMisc.GetPhysycalTmpPath(cCom, Request.PhysicalApplicationPath)
                cCom.Log("ruta obtenida :" & pathFicherosTemporales & "va obtener formato fichero", "traza plantilla", "", "")

                ' The format is the extension of the stored template name, upper-cased so the
                ' comparisons below match docx and DOCX alike.
                formatoPlantilla = ObtenerFormatoArchivo(idPlantilla, tablaPLantilla, columnaPLantilla, cCom) ''Recupero el formato del archivo       
                formatoPlantilla = formatoPlantilla.ToUpper()

                cCom.Log("formato obtenido : " & formatoPlantilla, "traza plantilla", "", "")
                cCom.Log("va a por el manejador de plantillas", "traza plantilla", "", "")

                Dim plantillasCabecera As New cPlantillas.cPlantilla(cCom)
                ' Base name of the working file: form name, document id, timestamp and session id,
                ' with invalid file-name characters replaced. For example, Pedido and 12 give
                ' Pedido-12-<timestamp><sessionid>.doc. Later reads append "." and the format to
                ' this whole name, so output is looked for at names such as ...doc.DOCX.
                Dim nombreficheroDOCUMENTO As String = NombreFicheroValido(nbFormulario & "-" & idDoc & "-" & Date.Now.ToString("yyyyMMddhhmmss") & Session.SessionID & ".doc")

                cCom.Log("leer fichero de la ddbb", "traza plantilla", "", "")
                ' Passes the working path with the catalogue table, column, key column ID and
                ' idPlantilla; the replace calls below operate on the file at that path.
                plantillasCabecera.LeerFicheroDesdeBD(pathFicherosTemporales & nombreficheroDOCUMENTO, tablaPLantilla, columnaPLantilla, "ID", idPlantilla)


                cCom.Log("obtener datos del formulario", "traza plantilla", "", "")

                mensaje1 = ""
                ' mensaje1 is passed in so that, when the result is Nothing, its text can be shown
                ' below.
                infoformulario = plantillasCabecera.Cargarformulario(nbFormulario, idRegistroForm, mensaje1)

                cCom.Log("datos form obtenidos", "traza plantilla", "", "")

                ' A missing form only sets the message. Processing still continues into the format
                ' branches, where a later message can overwrite this one.
                If infoformulario Is Nothing Then  ''Comprobamos que tengamos datos del formulario
                    Me.mensaje.InnerText = mensaje1
                End If

                Dim mensaje2 As String = ""

                ''caso de fichero movimientos saco fichero
                If formatoPlantilla = "TXT" Or formatoPlantilla.Contains("HTM") Then
                    ' Plain text and HTML templates: TXT, or any format containing HTM, such as
                    ' HTML. A False result leaves the reason in mensaje2 for the error message
                    ' below.
                    If plantillasCabecera.buscarReemplazarFICHEROPLANO(pathFicherosTemporales & nombreficheroDOCUMENTO, idRegistroForm, mensaje2) Then

                        ' Only "0" stores the result; the second test adds nothing once the first
                        ' holds. Any other value, including a missing Salida, opens the file
                        ' instead.
                        If Salida = "0" And Salida <> vbNullString Then ''caso directo a la ddbb
                            Dim documento1 As Byte() = plantillasCabecera.ConvertirFicheroEnRutaTemporalEnBinario(pathFicherosTemporales & nombreficheroDOCUMENTO & "." & formatoPlantilla, cCom)

                            Using conn1 As New SqlConnection(cCom.BaseDatos.ConnectionString)
                                ' Table and column names come from the query string and are
                                ' bracket-quoted by IdentificadorSeguro. In this branch the
                                ' file-name column is always named Documento, unlike the Word
                                ' branch.
                                Dim cmd1 As New SqlCommand("UPDATE " & IdentificadorSeguro(nbTablaSalida) & " SET Documento = @documento, " & IdentificadorSeguro(nbColDatosSalida) & " = @documentodatos where id = @iddoc", conn1)
                                With cmd1

                                    .Parameters.Add("@documento", SqlDbType.VarChar).Value = nbDocSalida & "." & formatoPlantilla
                                    .Parameters.Add("@documentodatos", SqlDbType.Image, documento1.Length).Value = documento1
                                    ' idDoc is a string assigned to an Int parameter. A
                                    ' non-numeric value fails when the command runs and ends in
                                    ' the outer Catch.
                                    .Parameters.Add("@iddoc", SqlDbType.Int).Value = idDoc
                                    conn1.Open() : cmd1.ExecuteNonQuery() : conn1.Close()

                                End With
                            End Using
                        Else
                            ' Hands the converted file to OpenFile, using nbDocSalida plus the
                            ' extension as the name the user sees.
                            cUtilMisc.OpenFile(Me, pathFicherosTemporales & nombreficheroDOCUMENTO & "." & formatoPlantilla, nbDocSalida & "." & formatoPlantilla)

                        End If
                    Else
                        Me.mensaje.InnerText = "Error guardando" & vbCrLf & mensaje2
                    End If

                End If

                ''caso de word saco fichero
                If formatoPlantilla = "DOC" Or formatoPlantilla = "DOCX" Then
                    Try

                        ' Switching to PDF before the replace call makes the file that is read,
                        ' and the name stored or offered, end in .PDF.
                        If PDF = "1" Then formatoPlantilla = "PDF"
                        If plantillasCabecera.buscarReemplazarDOCUMENTOSWORD(cCom, pathFicherosTemporales & nombreficheroDOCUMENTO, idRegistroForm, mensaje2) Then
                            ' Only "0" writes to the table. The Else opens the file only when
                            ' Salida is missing, empty or "1" (in VB a Nothing string equals
                            ' vbNullString), so any other value produces no output.
                            If Salida = "0" Then  ''caso directo a la ddbb
                                Dim documento() As Byte

                                documento = plantillasCabecera.ConvertirFicheroEnRutaTemporalEnBinario(pathFicherosTemporales & nombreficheroDOCUMENTO & "." & formatoPlantilla, cCom)

                                nbColDatosSalida = nbColDatosSalida.ToUpper

                                ' The name column is the data column without DATOS. For example,
                                ' adjuntoDatos becomes ADJUNTODATOS and then ADJUNTO; the row gets
                                ' the file name there and the bytes in the data column.
                                Dim camposinDatos As String = nbColDatosSalida.Replace("DATOS", String.Empty)

                                Using conn1 As New SqlConnection(cCom.BaseDatos.ConnectionString)
                                    Dim cmd1 As New SqlCommand("UPDATE " & IdentificadorSeguro(nbTablaSalida) & " SET " & IdentificadorSeguro(camposinDatos) & " = @documento ," & IdentificadorSeguro(nbColDatosSalida) & " = @documentodatos where id = @iddoc", conn1)
                                    With cmd1

                                        .Parameters.Add("@documento", SqlDbType.VarChar).Value = nbDocSalida & "." & formatoPlantilla
                                        .Parameters.Add("@documentodatos", SqlDbType.Image, documento.Length).Value = documento
                                        .Parameters.Add("@iddoc", SqlDbType.Int).Value = idDoc
                                        conn1.Open() : cmd1.ExecuteNonQuery() : conn1.Close()

                                    End With
                                End Using
                            Else
                                If Salida = vbNullString Or Salida = "1" Then ''caso anexo documento

                                    cUtilMisc.OpenFile(Me, pathFicherosTemporales & nombreficheroDOCUMENTO & "." & formatoPlantilla, nbDocSalida & "." & formatoPlantilla)
                                End If

                            End If


                        End If


                    Catch ex As Exception
                        ' The Word branch shows the full exception text, and it does not rethrow,
                        ' so the outer Catch never sees these errors.
                        Me.mensaje.InnerText = "Error " & ex.ToString
                        cCom.Log(ex.Message, "traza plantilla", "", "")

                    End Try

                End If

            End If
        Catch ex1 As Exception

            ' Catches failures from the setup steps, the OPCIONES reads and the TXT branch. The
            ' message replaces any earlier one.
            cCom.Log(ex1.Message, "traza plantilla", "", "")
            Me.mensaje.InnerText = ex1.Message

            Exit Sub

        End Try


    End Sub

    ''' <summary>
    ''' Runs the same template fill and output as Page_Load, but uses the cComunArea passed in and
    ''' reports the outcome as a Boolean. It returns False only when one of its Catch blocks runs.
    ''' True also comes back when cCom is Nothing, when a replace step returns False, or when the
    ''' format matches neither branch.
    ''' </summary>
    Public Function sustituirElementosEnPlantillas(ByVal cCom As cComunArea) As Boolean

        Try

            If cCom IsNot Nothing Then cCom.Log("cCom creada", "traza plantilla", "", "")


            If cCom IsNot Nothing Then

                cCom.Log("cCom no es nula y va a reabrir la conexion de ddbb", "traza plantilla", "", "")

                cCom.Reabrir()

                cCom.Log("ddbb reabierta", "traza plantilla", "", "")


                ' The parameters are still read from the current request's query string, so the
                ' caller's request must carry the same keys Page_Load uses.
                Dim idPlantilla As String = Request.QueryString("idPlantilla")
                Dim idRegistroForm As String = Request.QueryString("idRegistroForm")
                Dim nbDocSalida As String = Request.QueryString("nbDocSalida")
                Dim nbFormulario As String = Request.QueryString("nbFormulario")
                Dim PDF As String = Request.QueryString("PDF")
                Dim nbTablaSalida As String = Request.QueryString("nbTablaSalida")
                Dim nbColDatosSalida As String = Request.QueryString("nbColDatosSalida")
                Dim idDoc As String = Request.QueryString("idDoc")
                Dim Salida As String = Request.QueryString("Salida")   ''0 decarga fichero  , 1 documento asociado , null muestra el documento

                Dim tablaPLantilla As String = New _Comunes.cSelect_(cCom.BaseDatos, "SELECT * FROM OPCIONES WHERE CLAVE='CATALOGO_PLANTILLA_TABLA'").Campo("valor").ToString
                Dim columnaPLantilla As String = New _Comunes.cSelect_(cCom.BaseDatos, "SELECT * FROM OPCIONES WHERE CLAVE='CATALOGO_PLANTILLA_COLUMNA'").Campo("valor").ToString

                Dim pathFicherosTemporales As String
                Dim formatoPlantilla As String
                Dim infoformulario As cCatalogFormulario
                Dim mensaje1 As String

                cCom.Log("Obtener ruta de ficheros temporales", "traza plantilla", "", "")
                pathFicherosTemporales = cUtilMisc.GetPhysycalTmpPath(cCom, Request.PhysicalApplicationPath)
                cCom.Log("ruta obtenida :" & pathFicherosTemporales & "va obtener formato fichero", "traza plantilla", "", "")

                formatoPlantilla = ObtenerFormatoArchivo(idPlantilla, tablaPLantilla, columnaPLantilla, cCom) ''Recupero el formato del archivo       
                formatoPlantilla = formatoPlantilla.ToUpper()

                cCom.Log("formato obtenido : " & formatoPlantilla, "traza plantilla", "", "")
                cCom.Log("va a por el manejador de plantillas", "traza plantilla", "", "")

                Dim plantillasCabecera As New cPlantillas.cPlantilla(cCom)
                Dim nombreficheroDOCUMENTO As String = NombreFicheroValido(nbFormulario & "-" & idDoc & "-" & Date.Now.ToString("yyyyMMddhhmmss") & Session.SessionID & ".doc")

                cCom.Log("leer fichero de la ddbb", "traza plantilla", "", "")
                plantillasCabecera.LeerFicheroDesdeBD(pathFicherosTemporales & nombreficheroDOCUMENTO, tablaPLantilla, columnaPLantilla, "ID", idPlantilla)


                cCom.Log("obtener datos del formulario", "traza plantilla", "", "")

                mensaje1 = ""
                infoformulario = plantillasCabecera.Cargarformulario(nbFormulario, idRegistroForm, mensaje1)

                cCom.Log("datos form obtenidos", "traza plantilla", "", "")

                If infoformulario Is Nothing Then  ''Comprobamos que tengamos datos del formulario
                    Me.mensaje.InnerText = mensaje1
                End If

                Dim mensaje2 As String = ""

                ''caso de fichero movimientos saco fichero
                If formatoPlantilla = "TXT" Or formatoPlantilla.Contains("HTM") Then
                    ' A False result from the plain-text replace only sets the message; the
                    ' function still reaches the True at the end.
                    If plantillasCabecera.buscarReemplazarFICHEROPLANO(pathFicherosTemporales & nombreficheroDOCUMENTO, idRegistroForm, mensaje2) Then

                        If Salida = "0" And Salida <> vbNullString Then ''caso directo a la ddbb
                            Dim documento1 As Byte() = plantillasCabecera.ConvertirFicheroEnRutaTemporalEnBinario(pathFicherosTemporales & nombreficheroDOCUMENTO & "." & formatoPlantilla, cCom)

                            Using conn1 As New SqlConnection(cCom.BaseDatos.ConnectionString)
                                Dim cmd1 As New SqlCommand("UPDATE " & IdentificadorSeguro(nbTablaSalida) & " SET Documento = @documento, " & IdentificadorSeguro(nbColDatosSalida) & " = @documentodatos where id = @iddoc", conn1)
                                With cmd1

                                    .Parameters.Add("@documento", SqlDbType.VarChar).Value = nbDocSalida & "." & formatoPlantilla
                                    .Parameters.Add("@documentodatos", SqlDbType.Image, documento1.Length).Value = documento1
                                    .Parameters.Add("@iddoc", SqlDbType.Int).Value = idDoc
                                    conn1.Open() : cmd1.ExecuteNonQuery() : conn1.Close()

                                End With
                            End Using
                        Else

                            cUtilMisc.OpenFile(Me, pathFicherosTemporales & nombreficheroDOCUMENTO & "." & formatoPlantilla, nbDocSalida & "." & formatoPlantilla)

                        End If
                    Else
                        Me.mensaje.InnerText = "Error guardando" & vbCrLf & mensaje2
                    End If

                End If

                ''caso de word saco fichero
                If formatoPlantilla = "DOC" Or formatoPlantilla = "DOCX" Then
                    Try

                        If PDF = "1" Then formatoPlantilla = "PDF"
                        If plantillasCabecera.buscarReemplazarDOCUMENTOSWORD(cCom, pathFicherosTemporales & nombreficheroDOCUMENTO, idRegistroForm, mensaje2) Then
                            ' Same rule as Page_Load: only "0" stores; a missing, empty or "1"
                            ' Salida opens the file; other values do nothing.
                            If Salida = "0" Then  ''caso directo a la ddbb
                                Dim documento() As Byte

                                documento = plantillasCabecera.ConvertirFicheroEnRutaTemporalEnBinario(pathFicherosTemporales & nombreficheroDOCUMENTO & "." & formatoPlantilla, cCom)

                                nbColDatosSalida = nbColDatosSalida.ToUpper

                                Dim camposinDatos As String = nbColDatosSalida.Replace("DATOS", String.Empty)

                                Using conn1 As New SqlConnection(cCom.BaseDatos.ConnectionString)
                                    Dim cmd1 As New SqlCommand("UPDATE " & IdentificadorSeguro(nbTablaSalida) & " SET " & IdentificadorSeguro(camposinDatos) & " = @documento ," & IdentificadorSeguro(nbColDatosSalida) & " = @documentodatos where id = @iddoc", conn1)
                                    With cmd1

                                        .Parameters.Add("@documento", SqlDbType.VarChar).Value = nbDocSalida & "." & formatoPlantilla
                                        .Parameters.Add("@documentodatos", SqlDbType.Image, documento.Length).Value = documento
                                        .Parameters.Add("@iddoc", SqlDbType.Int).Value = idDoc
                                        conn1.Open() : cmd1.ExecuteNonQuery() : conn1.Close()

                                    End With
                                End Using
                            Else
                                If Salida = vbNullString Or Salida = "1" Then ''caso anexo documento

                                    cUtilMisc.OpenFile(Me, pathFicherosTemporales & nombreficheroDOCUMENTO & "." & formatoPlantilla, nbDocSalida & "." & formatoPlantilla)
                                End If

                            End If


                        End If


                    Catch ex As Exception
                        Me.mensaje.InnerText = "Error " & ex.ToString
                        cCom.Log(ex.Message, "traza plantilla", "", "")
                        ' A failure in the Word branch ends the function with False instead of
                        ' falling through to the True at the end.
                        Return False

                    End Try

                End If

            End If
        Catch ex1 As Exception

            cCom.Log(ex1.Message, "traza plantilla", "", "")
            Me.mensaje.InnerText = ex1.Message
            Return False

        End Try

        ' Reached on every path that raised no exception, whether or not a document was produced.
        sustituirElementosEnPlantillas = True

    End Function

    ''' <summary>
    ''' Returns the extension of the template's stored file name. The configured data column is
    ''' upper-cased and stripped of DATOS to get the name column, so PLANTILLADATOS gives PLANTILLA.
    ''' That column is read for the row whose ID matches, and the text after the last dot is
    ''' returned, so carta.docx gives docx.
    ''' </summary>
    Private Function obtenerFormatoArchivo(idPlantilla As String, tablaPlantilla As String, columnaPlantilla As String, ByVal cCom As cComunArea) As String

        columnaPlantilla = columnaPlantilla.ToUpper()
        columnaPlantilla = columnaPlantilla.Replace("DATOS", String.Empty)

        ''recuperar el nombre del campo datos
        ''recuperar la extension
        Dim formato As String = ""

        Dim conn As New SqlConnection
        conn.ConnectionString = Get_CadCon()

        Dim tabla As cSelect_
        ' The id is embedded as a quoted literal with single quotes doubled, so a'b becomes
        ' 'a''b'. A Nothing id becomes an empty literal.
        tabla = New cSelect_(cCom.BaseDatos, "SELECT " & IdentificadorSeguro(columnaPlantilla) & " FROM " & IdentificadorSeguro(tablaPlantilla) & " WHERE ID = '" & If(idPlantilla, "").Replace("'", "''") & "'")
        Dim elcampo As String = tabla.Campo(columnaPlantilla).ToString

        Dim posicionPunto As Integer = elcampo.LastIndexOf(".")


        ' With no dot, posicionPunto is -1 and the substring is the whole name; an empty name
        ' gives an empty string.
        formato = elcampo.Substring(posicionPunto + 1, elcampo.Length - posicionPunto - 1)

        Return formato

    End Function

    ''' <summary>
    ''' Builds a connection string from appSettings through ConexionInicialALaBaseDeDatos, with the
    ''' other arguments starting as empty strings and False.
    ''' </summary>
    Private Function Get_CadCon() As String
        Dim config As NameValueCollection = ConfigurationManager.AppSettings()

        Dim pGestor As String = ""
        Dim pInstanciaDDBB As String = ""
        Dim pIntegrada As Boolean = False
        Dim sMensaje As String = ""
        Return _UtilPactiv.cUtilPactiv.ConexionInicialALaBaseDeDatos(config, pGestor, pInstanciaDDBB, pIntegrada, sMensaje)

    End Function

    ''' <summary>
    ''' Bracket-quotes a name that may carry a schema, for concatenation into SQL. Each
    ''' dot-separated part loses its outer brackets, has any inner ] doubled and is wrapped again.
    ''' For example, dbo.Mi]Tabla gives [dbo].[Mi]]Tabla] and [Pedidos] stays [Pedidos]. Null or
    ''' empty names come back unchanged.
    ''' </summary>
    Friend Shared Function IdentificadorSeguro(ByVal nombre As String) As String
        If String.IsNullOrEmpty(nombre) Then Return nombre
        Dim partes() As String = nombre.Split("."c)
        For i As Integer = 0 To partes.Length - 1
            partes(i) = "[" & partes(i).Trim("["c, "]"c).Replace("]", "]]") & "]"
        Next
        Return String.Join(".", partes)
    End Function

    ''' <summary>
    ''' Replaces every character that System.IO.Path rejects in file names with an underscore. On
    ''' Windows, for example, a/b:c.doc gives a_b_c.doc. Null or empty input comes back unchanged.
    ''' </summary>
    Private Shared Function NombreFicheroValido(ByVal nombre As String) As String
        If String.IsNullOrEmpty(nombre) Then Return nombre
        For Each c As Char In System.IO.Path.GetInvalidFileNameChars()
            nombre = nombre.Replace(c, "_"c)
        Next
        Return nombre
    End Function


End Class
