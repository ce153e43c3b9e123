' Exports one subform field of a catalog form to a spreadsheet download. Page_Loadcomplete reads
' the form id, parent id, form name, field name and a session key from the query string, then
' calls CrearTabla. CrearTabla loads the form, finds the field and builds a
' cControlCampoformulario2Excel in CCF. It also stores a file name from the form title in the Nbf
' hidden field. Page_Loadcomplete then either builds an .xlsx file with c2ExcelNPOI from CCF, or
' sets Excel response headers so the page's own rendered markup downloads as an .xls file.
Imports _Apunte
Imports _Comunes
Imports _Utlxls


Partial Public Class WFCampoForm2Excel
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState
    ''' <summary>
    ''' Form name that EsElFormularioDeInicio compares against; for that form CrearTabla loads data
    ''' record "1" instead of the requested id.
    ''' </summary>
    Protected Const DEFAULT_FORMULARIOPRINCIPAL As String = "PanelControl.General"
    Dim pIdform As String = String.Empty
    Dim pPadreIdform As String = String.Empty
    Dim PFormulario As String = String.Empty
    Dim pCampoForm As String = String.Empty
    Dim pForm As cCatalogFormulario = Nothing
    Dim cCom As cComunArea
    Dim pNombreFichero As String = String.Empty
    Dim pXSame As String = String.Empty
    Dim pSQL As String = String.Empty
    Protected PreferenciasDeUsuario As cPreferenciasDeUsuario = Nothing

    Protected Sub Page_Loadcomplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadComplete
        Try
            ' A Nothing result means page preparation failed, and the handler stops before reading
            ' any parameters.
            cCom = cUtilMisc.PrepararPagina_(Me, PreferenciasDeUsuario, False, True, True, True, True, 0, True)
            If cCom Is Nothing Then Return

            pIdform = Request.QueryString("Id")
            pPadreIdform = Request.QueryString("pId")
            ' Normalises a missing pId to an empty string so later IsNull checks and string
            ' concatenation behave the same whether the parameter was absent or blank.
            pPadreIdform = IIf(pPadreIdform Is Nothing, String.Empty, pPadreIdform)
            PFormulario = Request.QueryString("form")
            pCampoForm = Request.QueryString("cform")
            ' The "code" parameter is a Session key, not SQL; the session value stored under it
            ' becomes pSQL and is handed to the cControlCampoformulario2Excel constructor. A
            ' missing key leaves pSQL empty.
            Dim code As String = Request.QueryString("code")
            If Not cUtilCadena.IsNull(code) Then
                pSQL = Session(code)
            End If
            If pSQL Is Nothing Then pSQL = String.Empty
            ' Must run before the file name is read on the next line, because CrearTabla writes
            ' the normalised title into Nbf.Value.
            CrearTabla()

            pNombreFichero = Nbf.Value
            divControlesocultos.Controls.Clear()
            ' The button is hidden and removed from form1 so it is not rendered into the page
            ' markup that the xls modes send as the spreadsheet body.
            ButtonDisplayExcel.Style("display") = "none"
            form1.Controls.Remove(ButtonDisplayExcel)

            ' The setting defaults to "xlsx", so the NPOI path runs unless CONFIG_EXPORT_XLS_MODO
            ' is explicitly set to another value.
            If cCom.Get_ConfigValue2String("CONFIG_EXPORT_XLS_MODO", "xlsx") = "xlsx" Then
                'activamos el nuevo modo xlsx
                mydiv.Controls.Clear()

                ' CCF stays Nothing when the field was not found or is not a subform field, and
                ' then no file is produced.
                If CCF Is Nothing Then Return
                Dim o As New c2ExcelNPOI(CCF.CampoForm, CCF.Sel)
                If o.CrearWorkBook(True) Then
                    Dim rutaFich As String = cCom.CrearRutaTmpFile
                    ' The workbook goes to a temporary path from cCom first; OpenFile then sends
                    ' it under the title-based name with an .xlsx extension.
                    If o.WriteToFile(rutaFich) Then
                        cUtilMisc.OpenFile(Me, rutaFich, pNombreFichero & ".xlsx")
                    End If
                End If

            Else

                'activamos modo xls 
                Select Case cCom.GetOpcionValue("PRUEBAS_EXPORTAR_EXCEL")
                    ' With the test option empty, headers are only added to a buffered response,
                    ' and the page then renders normally so its HTML becomes the .xls content.
                    Case String.Empty
                        'modo oficial
                        Response.Charset = "UTF-8"
                        Response.Buffer = True
                        Response.ContentEncoding = System.Text.Encoding.Default
                        Response.ContentType = "application/vnd.ms-excel"
                        Response.AddHeader("Content-Type", "application/vnd.ms-excel")
                        Response.AddHeader("Content-Disposition", "attachment;filename=""" & pNombreFichero & ".xls""")
                        ' Disabling view state keeps less page state serialized into the markup
                        ' that becomes the file.
                        Me.EnableViewState = False
                    Case "1"
                        ' Modes 1 to 3 wipe any pending output and headers, set private caching,
                        ' and flush at once so the headers are sent before the page markup;
                        ' headers cannot be changed after the flush.
                        Context.Response.Clear()
                        Context.Response.ClearContent()
                        Context.Response.ClearHeaders()
                        Context.Response.Cache.SetCacheability(System.Web.HttpCacheability.Private)
                        Context.Response.CacheControl = "private"
                        Context.Response.Charset = "UTF-8"
                        Context.Response.ContentEncoding = System.Text.Encoding.Default
                        Context.Response.AppendHeader("Pragma", "cache")
                        Context.Response.AppendHeader("Expires", "60")
                        Context.Response.ContentType = "application/vnd.ms-excel"
                        Context.Response.AppendHeader("Content-Disposition", "attachment;filename=" & pNombreFichero & ".xls")
                        Context.Response.Flush()
                    Case "2"
                        Context.Response.Clear()
                        Context.Response.ClearContent()
                        Context.Response.ClearHeaders()
                        Context.Response.Cache.SetCacheability(System.Web.HttpCacheability.Private)
                        Context.Response.CacheControl = "private"
                        Context.Response.Charset = "UTF-8"
                        Context.Response.ContentEncoding = System.Text.Encoding.Default
                        Context.Response.AppendHeader("Pragma", "no-cache")
                        Context.Response.AppendHeader("cache-control", "no-cache")
                        Context.Response.AppendHeader("Expires", "60")
                        Context.Response.ContentType = "application/vnd.ms-excel"
                        Context.Response.AppendHeader("Content-Disposition", "attachment;filename=" & pNombreFichero & ".xls")
                        Context.Response.Flush()
                    Case "3"
                        Context.Response.Clear()
                        Context.Response.ClearContent()
                        Context.Response.ClearHeaders()
                        Context.Response.Cache.SetCacheability(System.Web.HttpCacheability.Private)
                        Context.Response.CacheControl = "private"
                        Context.Response.Charset = "UTF-8"
                        Context.Response.ContentEncoding = System.Text.Encoding.Default
                        Context.Response.ContentType = "application/vnd.ms-excel"
                        Context.Response.AppendHeader("Content-Disposition", "attachment;filename=" & pNombreFichero & ".xls")
                        Context.Response.Flush()
                    ' Modes 4 and 6, and any unlisted value, set no headers, so the page renders
                    ' as ordinary HTML.
                    Case "4"
                    ' Mode 5 repeats the default mode but names the download with an .xlsx
                    ' extension.
                    Case "5"
                        'xlsx
                        Response.Charset = "UTF-8"
                        Response.Buffer = True
                        Response.ContentEncoding = System.Text.Encoding.Default
                        Response.ContentType = "application/vnd.ms-excel"
                        Response.AddHeader("Content-Type", "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet")
                        Response.AddHeader("Content-Disposition", "attachment;filename=""" & pNombreFichero & ".xlsx""")
                        Me.EnableViewState = False
                    Case "6"
                    Case Else

                End Select
            End If

            Return

        Catch ex As Exception
            ' Any exception, including one raised by CrearTabla, is logged through cCom and the
            ' user is redirected.
            cUtilMisc.LogExcepcionYRedirect(Me, ex, cCom, "Page_Loadcomplete", Me)
        End Try
    End Sub

    Protected ReadOnly Property EsElFormularioDeInicio() As Boolean
        Get
            Return (PFormulario = DEFAULT_FORMULARIOPRINCIPAL)
        End Get
    End Property

    ''' <summary>
    ''' Sends the message to the shared redirect helper, identifying this page as the source.
    ''' </summary>
    Protected Sub TratarError(ByVal Msj As String)
        cUtilMisc.MensajeRedirect(Msj, Response, Session, "WFCampoForm2Excel", True, 1, False)
    End Sub


#Region "2Excel"
    ''' <summary>
    ''' Filled only by CrearTabla, and only when the requested field is a
    ''' cCatalogProcesoCampo_Formulario; Page_Loadcomplete reads it afterwards.
    ''' </summary>
    Dim CCF As cControlCampoformulario2Excel = Nothing
    Public Sub CrearTabla()
        'Creamos un formulario
        'obtener la config
        'Organizarlo
        If cUtilCadena.IsNull(pIdform) Or cUtilCadena.IsNull(PFormulario) Or cUtilCadena.IsNull(pCampoForm) Then
            TratarError("¬" & "Faltan datos de la plantilla excel o del formulario")
        End If
        pForm = New cCatalogFormulario(cCom)
        ' Loads the form by name with the requested record id and parent id; if the load fails,
        ' the error message includes the form name and id.
        If Not pForm.LoadXNombre(PFormulario, Nothing, False, False, pIdform, pPadreIdform, True) Then
            TratarError(cCom.GetWord("¬Se ha producido un Error al cargar el formulario", Nothing) & " " & PFormulario _
                        & "(" & pIdform & ")")
        Else
            Dim CampoFormulario As cCatalogProcesoCampo
            Dim CampoFormulario_Formulario As cCatalogProcesoCampo_Formulario
            Dim TituloFormulario As String
            Dim esexpansible As Boolean
            ' Sets the load state to structure before CargarEstructuraFormulario is called.
            pForm.EstadoDecarga = cCatalogFormulario.eEstadoDeCargaDelFormulario.Estructura

            If pForm.CargarEstructuraFormulario(False, Nothing) Then
                esexpansible = True
                If EsElFormularioDeInicio Then
                    Try

                        ' The start form always loads record "1". A cALVAVEXException from that
                        ' load only has its log entry deleted, so the page goes on; any other
                        ' exception is rethrown to the outer handler.
                        pForm.CargarDatosDelformularioXId("1", False, False, False)
                        pForm.IdRegistroDatos = "1"
                    Catch ex2 As Exception

                        'añadido 12 07 al no haber instalaion 1 en tabla uss se produce un erro

                        If TypeOf ex2 Is cALVAVEXException Then
                            cCom.BorrarLog(CType(ex2, cALVAVEXException).IdLog)
                        Else
                            Throw ex2
                        End If
                    End Try
                Else
                    esexpansible = pForm.CargarDatosDelformularioXId(pIdform, False, False, False)
                    pForm.IdRegistroDatos = pIdform
                End If
                If Not cUtilCadena.IsNull(pPadreIdform) Then
                    pForm.IdRegistroDatosPadre = pPadreIdform
                End If

                ' Converts the field name received as a column name into the key used by
                ' CamposFormulario. For example, a cform value naming a column is looked up by its
                ' field name here.
                pCampoForm = pForm.NombreCampoXNombrecolumna(pCampoForm)

                If pForm.CamposFormulario.Contains(pCampoForm) Then
                    CampoFormulario = pForm.CamposFormulario(pCampoForm)
                    If TypeOf CampoFormulario Is cCatalogProcesoCampo_Formulario Then
                        CampoFormulario_Formulario = CampoFormulario
                        ' The control receives the page and the session-supplied SQL, then the
                        ' field's column name, control name and process data, before it builds its
                        ' controls.
                        CCF = New cControlCampoformulario2Excel(Me, pSQL)
                        CCF.CampoFormulario = CampoFormulario_Formulario
                        CCF.NombreCampoDatos = CampoFormulario_Formulario.ColumnName
                        CCF.NombreControl = CampoFormulario_Formulario.Nombre
                        CCF.DatoProceso = CampoFormulario_Formulario.MiDatoProceso
                        CCF.Visible = True

                        mydiv.Controls.Clear()
                        ' Renders the field's grid into mydiv; the default xls mode exports this
                        ' markup directly.
                        CCF.AddControls_Generico(mydiv, True, False, False, 0, 0, True)

                        TituloFormulario = pForm.Titulo
                        ' When the subform has its own column form, that form's title names the
                        ' file instead of the parent form's title.
                        If Not CCF.CampoForm Is Nothing AndAlso Not CCF.CampoForm.FomularioParaColumnas Is Nothing Then
                            TituloFormulario = CCF.CampoForm.FomularioParaColumnas.Titulo
                        End If

                        pNombreFichero = cUtilCadena.NormalizarCadenaParaNombreDeFichero(TituloFormulario)
                        ' A title that normalises to nothing gives the file name "Data", so the
                        ' download becomes Data.xlsx or Data.xls.
                        pNombreFichero = IIf(cUtilCadena.IsNull(pNombreFichero), "Data", pNombreFichero)
                        Nbf.Value = pNombreFichero
                    End If
                End If
            End If
        End If
    End Sub

#End Region

End Class
