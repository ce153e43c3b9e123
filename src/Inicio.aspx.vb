Imports System.Collections.Specialized
Imports _Apunte
Imports _Comunes

''' <summary>
''' Start of the pages that read the session: prepares it, stores from the query string what the
''' page named in ir reads, and redirects there with the rest of the query.
''' </summary>
Public Class Inicio
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Starts as Nothing; PrepararPagina_ takes it ByRef and puts a new cPreferenciasDeUsuario in
    ''' it when it is still Nothing.
    ''' </summary>
    Protected PreferenciasDeUsuario As cPreferenciasDeUsuario = Nothing

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Gets the session's cComunArea, or makes and stores one; the report case needs it to read
        ' the report catalog.
        Dim cCom As cComunArea = cUtilMisc.PrepararPagina_(Me, PreferenciasDeUsuario)
        Dim ir As String = Request.QueryString("ir")
        ' resto is a separate copy of the whole query, so keys can be removed from it without
        ' touching Request.QueryString. Each key that a case stores in the session is removed, and
        ' only the rest is forwarded; for example ?ir=WFSGExcel.aspx&sql=X&a=1 redirects to
        ' WFSGExcel.aspx?a=1.
        Dim resto As NameValueCollection = HttpUtility.ParseQueryString(Request.QueryString.ToString())
        resto.Remove("ir")
        Select Case ir
            Case "WFSGExcel.aspx"
                ' The SQL is kept under the one fixed key TmpVSession, encrypted with the target
                ' page's name.
                Session("TmpVSession") = cUtilCrypto.FastEncrypt(Request.QueryString("sql"), "WFSGExcel.aspx")
                resto.Remove("sql")
            Case "WFCampoForm2Excel.aspx"
                ' The session key is the value of code; code stays in resto, so the target page
                ' receives the key it must read.
                Session(Request.QueryString("code")) = Request.QueryString("sql")
                resto.Remove("sql")
            Case "WFListaActividadesXLS.aspx"
                Dim nodo As New cPrimerVistazoAtributo
                nodo.SqL4Select = Request.QueryString("SqL4Select")
                nodo.SqlCond = Request.QueryString("SqlCond")
                nodo.SqlOrden = Request.QueryString("SqlOrden")
                nodo.SqlGroup = Request.QueryString("SqlGroup")
                nodo.SqlFromGroup = Request.QueryString("SqlFromGroup")
                nodo.CatalogFormularioDesigner = Request.QueryString("CatalogFormularioDesigner")
                ' NodeTag stays in the query, so the target page can find the node under that key.
                Session(Request.QueryString("NodeTag")) = nodo
                For Each parte As String In {"SqL4Select", "SqlCond", "SqlOrden", "SqlGroup", "SqlFromGroup", "CatalogFormularioDesigner"}
                    resto.Remove(parte)
                Next
            Case "WFReport.aspx", "xls_WFJReport.aspx"
                ' The key is WFReportInfo followed by identif, so identif=7 gives WFReportInfo7.
                ' The report is loaded now; a name that is not in the catalog gives an info with
                ' no Sql.
                Session("WFReportInfo" & Request.QueryString("identif")) = New cReportInfo(cCom, Request.QueryString("informe"), True)
                resto.Remove("informe")
        End Select
        ' When ir matches no case, nothing is stored and every other parameter is forwarded. The
        ' "?" is added even when resto is empty. With False the request is not aborted, so the
        ' page's life cycle runs to its end.
        Response.Redirect(ir & "?" & resto.ToString(), False)
    End Sub

End Class
