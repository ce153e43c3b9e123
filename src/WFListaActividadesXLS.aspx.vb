' Serves a list of activities as a spreadsheet download instead of a normal page. On LoadComplete
' it reads the query string into page fields and takes the list definition object that was stored
' in session under the NodeTag key. A configuration value then picks the output path. By default
' it builds an xlsx workbook in a temporary file and sends that file. Otherwise CargaActividades
' resolves variables in the stored SQL fragments, and Carga hands them to a table object that
' queries the data and renders it as an HTML table inside DivListaActividades, which the response
' then marks as an Excel attachment.
Imports _Apunte
Imports _Comunes

Public Class WFListaActividadesXLS
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set at the start of Page_LoadComplete by PrepararPagina_, and used by every later call, so
    ''' it must exist before CargaActividades or Carga run.
    ''' </summary>
    Protected pCom As cComunArea

    Protected pTablaListaActividades As cTablaListaActividades = Nothing

    Protected pNodeElement As cPrimerVistazoAtributo = Nothing

    Protected pFiltroFecha As String = ""
    Protected pFiltroFechaModo As String = ""

    ''' <summary>
    ''' Switched to the print-XLS mode during load, and Carga reads it to give the table header the
    ''' extra " print " class.
    ''' </summary>
    Protected pModofuncionamiento As cAuxListaActividades.eModoFuncionamiento = cAuxListaActividades.eModoFuncionamiento.ListaActividadesModoNormal

    Protected pIdentif As String = ""
    Protected pTipoProceso As String = ""
    Protected pIdCliente As String = ""
    Protected pIFRRedim As String = ""
    Protected pIdRep As String = ""
    Protected pNombreFichero As String = ""

    Protected pEstoyEnUnaPaginaDeBusqueda As Boolean = False

    Protected pOrderDirection As String = ""
    Protected pOrderBy As String = ""

    Protected PreferenciasDeUsuario As cPreferenciasDeUsuario = Nothing

    Protected Sub Page_LoadComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadComplete
        ' Any exception on either export path is logged and handled by LogExcepcionYRedirect, so
        ' no partial file is reported as success.
        Try

            '-----Cargar el objeto Comun------
            pCom = cUtilMisc.PrepararPagina_(Me, PreferenciasDeUsuario, False, True, True, True, True, 0, True)
            '--------------------------------

            Dim Id As String = IIf(Request.QueryString("Id") Is Nothing, "", Request.QueryString("Id"))
            Dim NodeTag As String = IIf(Request.QueryString("NodeTag") Is Nothing, "", Request.QueryString("NodeTag"))

            pFiltroFecha = IIf(Request.QueryString("DT") Is Nothing, "", Request.QueryString("DT"))
            pFiltroFechaModo = IIf(Request.QueryString("MD") Is Nothing, "", Request.QueryString("MD"))

            pIdentif = IIf(Request.QueryString("Identif") Is Nothing, "", Request.QueryString("Identif"))
            pTipoProceso = IIf(Request.QueryString("TIPPROC") Is Nothing, "", Request.QueryString("TIPPROC"))
            pIdCliente = IIf(Request.QueryString("IDCLI") Is Nothing, "", Request.QueryString("IDCLI"))
            pIFRRedim = IIf(Request.QueryString("IFRRedim") Is Nothing, "", Request.QueryString("IFRRedim"))
            pIdRep = cUtilCadena.Str2StrNum(IIf(Request.QueryString("IdRep") Is Nothing, "", Request.QueryString("IdRep")), "")
            ' A missing name gives "Datos". The check below compares in lower case, so "Informe"
            ' becomes "Informe.xls", while "Informe.XLS" and "a.xlsx" are left unchanged.
            pNombreFichero = IIf(cUtilCadena.IsNull(Request.QueryString("name")), "Datos", Request.QueryString("name"))
            If Not pNombreFichero.Trim().ToLower().Contains(".xls") Then
                pNombreFichero = pNombreFichero & ".xls"
            End If

            ' True only when NodeTag starts with the search prefix. For example,
            ' "WFListaActividades_Busqueda_2" gives True, while an empty NodeTag gives IndexOf -1
            ' and so False.
            pEstoyEnUnaPaginaDeBusqueda = NodeTag.IndexOf("WFListaActividades_Busqueda") = 0

            pOrderBy = IIf(Request.QueryString("orderby") Is Nothing, "", Request.QueryString("orderby"))
            pOrderDirection = IIf(Request.QueryString("orderdirection") Is Nothing, "", Request.QueryString("orderdirection"))

            pModofuncionamiento = cAuxListaActividades.eModoFuncionamiento.ListaActividadesModoImprimirXLS

            ' The list definition is read from session and then removed under the same key, so it
            ' serves one export. A repeat request with the same NodeTag finds Nothing.
            If pNodeElement Is Nothing Or Session(NodeTag) IsNot Nothing Then
                pNodeElement = CType(Session(NodeTag), cPrimerVistazoAtributo)
                Session.Remove(NodeTag)
            End If

            ' "xlsx" is passed as the fallback value, so only a configured value other than "xlsx"
            ' selects the HTML-table path.
            If pCom.Get_ConfigValue2String("CONFIG_EXPORT_XLS_MODO", "xlsx") = "xlsx" Then

                ' Nothing is rendered into the div on this path, because the output is the
                ' workbook file.
                DivListaActividades.Controls.Clear()

                Dim pTablaListaActividades_Xls As New cTablaListaActividades_Xls(pCom, pNodeElement)
                ' If building the workbook or writing the temporary file returns False, no file is
                ' sent and no error is raised here.
                If pTablaListaActividades_Xls.CrearWorkBook Then
                    Dim aFileName As String = pCom.CrearRutaTmpFile()
                    If pTablaListaActividades_Xls.WriteToFile(aFileName) Then
                        ' The download name takes ".xlsx" in place of the name's ".xls", so "Datos" is
                        ' sent as "Datos.xlsx".
                        cUtilMisc.OpenFile(Me, aFileName, IO.Path.ChangeExtension(pNombreFichero, ".xlsx"))
                    End If
                End If

            Else

                ' Without a list definition the div stays empty, but the Excel headers below are
                ' still added.
                If Not pNodeElement Is Nothing Then
                    CargaActividades(pNodeElement)
                End If

                '----------------------------------------------
                Response.Charset = "UTF-8"
                Response.Buffer = True
                Response.ContentEncoding = System.Text.Encoding.Default
                ' The page's own HTML output, which is the table inserted by Carga, is what the
                ' browser receives under this spreadsheet content type.
                Response.ContentType = "application/vnd.ms-excel"

                ' Here the name keeps the ".xls" form built earlier, unlike the xlsx path.
                Response.AddHeader("Content-Disposition", "attachment;filename=" & pNombreFichero)
                Response.AddHeader("Content-Type", "application/vnd.ms-excel")

                '--------------------------------------------------
            End If

        Catch ex As Exception
            cUtilMisc.LogExcepcionYRedirect(Me, ex, pCom, "Page_Load", Me)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the list for a stored definition. The date filters are reset first, so no date filter
    ''' from the query string reaches this load.
    ''' </summary>
    Public Sub CargaActividades(ByVal aNodeTag As cPrimerVistazoAtributo)

        Try

            pFiltroFecha = ""
            pFiltroFechaModo = ""
            pNodeElement = aNodeTag

            If pNodeElement Is Nothing Then Exit Sub

            ' Each of the five SQL fragments goes through SustituirVariables with the same
            ' arguments before use. CatalogFormularioDesigner is passed both as Nombre and as
            ' CatalogFormDesigner.
            Carga(cUtilSustituirVariables.SustituirVariables(pCom, aNodeTag.SqL4Select, Nothing, "", Nothing, Nothing, cDatoProceso.eModoSqlValue.SqlValue, True, True, True, 0), cUtilSustituirVariables.SustituirVariables(pCom, aNodeTag.SqlCond, Nothing, "", Nothing, Nothing, cDatoProceso.eModoSqlValue.SqlValue, True, True, True, 0), cUtilSustituirVariables.SustituirVariables(pCom, aNodeTag.SqlOrden, Nothing, "", Nothing, Nothing, cDatoProceso.eModoSqlValue.SqlValue, True, True, True, 0), cUtilSustituirVariables.SustituirVariables(pCom, aNodeTag.SqlGroup, Nothing, "", Nothing, Nothing, cDatoProceso.eModoSqlValue.SqlValue, True, True, True, 0), cUtilSustituirVariables.SustituirVariables(pCom, aNodeTag.SqlFromGroup, Nothing, "", Nothing, Nothing, cDatoProceso.eModoSqlValue.SqlValue, True, True, True, 0), aNodeTag.CatalogFormularioDesigner, aNodeTag.CatalogFormularioDesigner)

        Catch ex As Exception
            ' Unlike Page_LoadComplete, this passes the exception message rather than the page as
            ' the first argument.
            cUtilMisc.LogExcepcionYRedirect(ex.Message, ex, pCom, "CargaActividades", Me)
        End Try
    End Sub

    ''' <summary>
    ''' Configures a fresh table object with the given SQL parts and CSS classes, loads the data,
    ''' and inserts the printable table into DivListaActividades.
    ''' </summary>
    Public Sub Carga(ByVal TxtSelect As String, ByVal TxtWhere As String, ByVal TxtOrder As String, ByVal TxtSqlGroup As String, ByVal TxtSqlFromGroup As String, ByVal Nombre As String, ByVal CatalogFormDesigner As String)
        'CatalogFormDesigner: este parametro es el que sirve para identificar el tipo de lista que hay que obtener

        pTablaListaActividades = New cTablaListaActividades(pCom, Me)
        pTablaListaActividades.Id = "MyGridView"

        pTablaListaActividades.SqlSelect = TxtSelect
        pTablaListaActividades.SqlWhere = TxtWhere
        pTablaListaActividades.SqlGroup = TxtSqlGroup
        pTablaListaActividades.SqlFromGroup = TxtSqlFromGroup
        pTablaListaActividades.NombreForm = CatalogFormDesigner
        pTablaListaActividades.SqlAdicionalcond = ""

        pTablaListaActividades.SqlOrder = TxtOrder

        ' In XLS mode the header class is " PWTableHeader print ", and otherwise it is "
        ' PWTableHeader ".
        pTablaListaActividades.CSSHead = IIf(pModofuncionamiento = cAuxListaActividades.eModoFuncionamiento.ListaActividadesModoImprimirXLS, " PWTableHeader print ", " PWTableHeader ")
        pTablaListaActividades.CSSRow1 = " PWTableRow PWTableRow1 "
        pTablaListaActividades.CSSRow2 = " PWTableRow PWTableRow2 "
        pTablaListaActividades.CSSRowSelected = " active "

        ' Columns are loaded only when the data update succeeds, but the table is inserted into
        ' the div either way.
        If pTablaListaActividades.ActualizarDatos(Nothing) Then
            pTablaListaActividades.CargarColumnas(True)
        End If
        pTablaListaActividades.InsertarTablaParaImprimir(DivListaActividades)
    End Sub

End Class
