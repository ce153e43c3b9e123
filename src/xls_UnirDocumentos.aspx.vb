Imports _Comunes
Imports _Comunes.cUtilCrypto
Imports _Apunte
Imports _Apunte.cUtilMisc
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports _Apunte.cUtilDocument
Imports _Utlxls.cExcel
Imports _Plantillas

Partial Public Class xls_UnirDocumentos
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected PreferenciasDeUsuario As cPreferenciasDeUsuario = Nothing

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The shared cComunArea is read from session rather than built by page preparation. When
        ' it is absent, an exception is thrown so the request ends through the error path below.
        Dim variableSession As cComunArea = Session("VariablesGlobales")

        Try

            If Not variableSession Is Nothing Then variableSession.Log("cCom Creada", "traza unir documentos")
            If Not variableSession Is Nothing Then

                variableSession.Log("reabrir base de datos", "traza unir documentos")

                ' Reopens the database connection of the session object before any query uses it.
                variableSession.Reabrir()

                variableSession.Log("ddbb re-abierta", "traza unir documentos")

                Dim idAgenda = Request.QueryString("idAgenda")
                Dim nbColId = Request.QueryString("nbColId")
                Dim nbTablaDocs = Request.QueryString("nbTablaDocs")
                Dim nbColBinario = Request.QueryString("nbColBinario")
                Dim nbColGrupoDocs = Request.QueryString("nbColGrupoDocs")
                Dim idGrupoDocs = Request.QueryString("idGrupoDocs")
                Dim ordenDocs = Request.QueryString("ordenDocs")
                Dim nbTablaSalida = Request.QueryString("nbTablaSalida")
                Dim esPDF = Request.QueryString("PDF")
                Dim nbColGuardarDocFinal = Request.QueryString("nbColGuardarDocFinal")
                Dim idFilaDocFinal = Request.QueryString("idFilaDocFinal")
                Dim nbDocSalida = Request.QueryString("nbDocSalida")
                Dim cselect As String
                variableSession.Log("hacer cselect", "traza unir documentos")

                ' Table and column names come from the query string and each passes through
                ' IdentificadorSeguro. The agenda and group ids are bound as parameters. Rows
                ' without a DOCUMENTO file name are excluded, and ordenDocs sets the merge order.
                cselect = "SELECT " & xls_WFPlantilla.IdentificadorSeguro(nbColBinario) & ",DOCUMENTO " _
                            & " FROM " & xls_WFPlantilla.IdentificadorSeguro(nbTablaDocs) _
                            & " INNER JOIN [_USB_CATDOCUMENTOS] ON [_USB_CATDOCUMENTOS].ID = " & xls_WFPlantilla.IdentificadorSeguro(nbTablaDocs) & ".TIPODOCUMENTO" _
                            & " WHERE " & xls_WFPlantilla.IdentificadorSeguro(nbColId) & " = @IDAGENDA" _
                            & " AND " & xls_WFPlantilla.IdentificadorSeguro(nbColGrupoDocs) & " = @IDGRUPODOCS" _
                            & " AND DOCUMENTO IS NOT NULL" _
                            & " ORDER BY " & xls_WFPlantilla.IdentificadorSeguro(ordenDocs)

                variableSession.Log("cselect realizada : " & cselect, "traza unir documentos")


                Dim Salida = Request.QueryString("Salida")

                variableSession.Log("va ejecutar la cSelect", "traza unir documentos")

                Dim cs As New cSelect_(variableSession.BaseDatos, cselect, "@IDAGENDA", idAgenda, "@IDGRUPODOCS", idGrupoDocs)

                variableSession.Log("cSelect hecha", "traza unir documentos")

                Dim pdfADevolver() As Byte
                ' The array has cs.Count + 1 slots and i advances on every row, so each document
                ' keeps its row position. Slots for rows that are not Word files stay Nothing, and
                ' so does the last slot.
                Dim documentos(cs.Count)() As Byte

                Dim i As Integer

                Dim docs As New cPlantillas.cPlantilla(variableSession)

                Dim tmpPath = cUtilMisc.GetPhysycalTmpPath(variableSession, Request.PhysicalApplicationPath)

                Dim tipoFichero As String
                ' Only PDF=1 selects pdf output. Any other value, including an absent one, gives
                ' doc.
                If esPDF = "1" Then
                    tipoFichero = "pdf"
                Else
                    tipoFichero = "doc"
                End If

                i = 0
                Dim extension As String
                Do While Not cs.EOF


                    ' Takes the text after the last dot of the file name, so "Acta.final.DOCX"
                    ' becomes "docx" after lower-casing. A name without a dot is kept whole.
                    extension = cs.Campo(1).Substring(cs.Campo(1).LastIndexOf(".") + 1, cs.Campo(1).Length - cs.Campo(1).LastIndexOf(".") - 1)
                    extension = extension.ToLower
                    If extension = "doc" Or extension = "docx" Then

                        documentos(i) = cs.Campo(0)

                    End If

                    cs.MoveNext()
                    i += 1
                Loop

                ' Merges the collected bytes into one file. A Nothing result skips both storing
                ' and sending, and the log line then shows an empty size.
                pdfADevolver = docs.UnirDocumentos(documentos, esPDF, tmpPath, nbDocSalida, Salida, variableSession, Session.SessionID)

                variableSession.Log("documento unido con tamaño: " & pdfADevolver?.Length.ToString, "traza unir documentos")

                If Not pdfADevolver Is Nothing Then

                    Dim nbColCortado As String

                    variableSession.Log("documento unido", "traza unir documentos")
                    ' Salida=0 stores the merged file in the database. Any other value sends the
                    ' file named nbDocSalida plus extension from the temp path to the browser.
                    If Salida = "0" Then

                        variableSession.Log("salida 0 va actualizar con el documento unido", "traza unir documentos")

                        ' The name column is derived from the data column by dropping "DATOS". For
                        ' example, documentoDatos becomes DOCUMENTODATOS for the bytes and
                        ' DOCUMENTO for the file name.
                        nbColGuardarDocFinal = nbColGuardarDocFinal.ToUpper

                        nbColCortado = nbColGuardarDocFinal.Replace("DATOS", String.Empty)

                        Using cn As New SqlClient.SqlConnection(variableSession.BaseDatos.ConnectionString)

                            Dim cadenaSql As String = "UPDATE " & xls_WFPlantilla.IdentificadorSeguro(nbTablaSalida) & " SET " & xls_WFPlantilla.IdentificadorSeguro(nbColCortado) & " = @DOCUMENTO ," & xls_WFPlantilla.IdentificadorSeguro(nbColGuardarDocFinal) & " = @DOCUMENTODATOS WHERE ID = @IDDOC"
                            Dim command As SqlCommand = New SqlCommand(cadenaSql, cn)

                            ' The stored file name is nbDocSalida plus the chosen extension, e.g.
                            ' "Resumen.pdf". The updated row is the one whose ID equals
                            ' idFilaDocFinal.
                            command.Parameters.Add("@DOCUMENTO", SqlDbType.VarChar).Value = nbDocSalida & "." & tipoFichero
                            command.Parameters.Add("@DOCUMENTODATOS", SqlDbType.Image, pdfADevolver.Length).Value = pdfADevolver
                            command.Parameters.Add("@IDDOC", SqlDbType.Int).Value = idFilaDocFinal

                            cn.Open()

                            command.ExecuteNonQuery()

                            variableSession.Log("update realizado", "traza unir documentos")

                            cn.Close()
                        End Using

                    Else

                        cUtilMisc.OpenFile(Me, tmpPath & nbDocSalida & "." & tipoFichero, nbDocSalida & "." & tipoFichero)

                    End If

                End If


            Else
                Throw New Exception("cCom es nothing")
            End If
        Catch ex As Exception
            If Not variableSession Is Nothing Then variableSession.Log("Problema Uniendo: " & ex.Message, "traza unir documentos")
            ' Any failure, including a missing session object, answers with status 500 and passes
            ' the message to MensajeRedirect.
            Response.StatusCode = 500
            cUtilMisc.MensajeRedirect("Problema Uniendo: " & ex.Message, Response, Session, "xls_UnirDocumentos")
        End Try


    End Sub


End Class
