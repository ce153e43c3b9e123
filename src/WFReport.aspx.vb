Imports _Comunes
Imports _Comunes.cUtilCadena
Imports _Apunte
Imports _Apunte.cReportInfo
Imports _Apunte.cUtilmisc
Imports _Apunte.cUtilDocument
Imports Microsoft.Reporting.WebForms
Imports System.Web.UI.WebControls

Partial Class WFReport
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Private RI As cReportInfo = Nothing
    Private w As String = ""
    Private h As String = ""

    Private miCom As cComunArea = Nothing
    Protected PreferenciasDeUsuario As cPreferenciasDeUsuario = Nothing

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The body's onload attribute is removed before PrepararPagina_ runs, so page preparation
        ' starts from a body with no onload handler.
        Mybody.Attributes.Remove("onload")
        miCom = cUtilMisc.PrepararPagina_(Me.Page, PreferenciasDeUsuario, False, True, True, True, False, 0, True)
        cUtilMisc.AplicarconfiguracionPagina(miCom, Me.Page)


        Dim RD As String = Request.QueryString("info")
        Dim RDId As String = Request.QueryString("identif")
        w = Request.QueryString("w")
        h = Request.QueryString("h")

        ' The query-string sizes lose 2 px each: w=800 gives a viewer 798px wide. Turning off
        ' SizeToReportContent makes the fixed size apply.
        If IsNumeric(w) Then
            MiReportViewer.Width = New Unit(Val(w - 2).ToString & "px")
            MiReportViewer.SizeToReportContent = False
        End If
        If IsNumeric(h) Then
            MiReportViewer.Height = New Unit(Val(h - 2).ToString & "px")
            MiReportViewer.SizeToReportContent = False
        End If

        ' There are two sources for the report description. The info value is parsed into a new
        ' cReportInfo, and identif names a session entry. When both are given, the session entry
        ' wins because it is assigned second.
        If Not cUtilCadena.IsNull(RD) Then
            RI = New cReportInfo(miCom, RD, True)
        End If

        If Not cUtilCadena.IsNull(RDId) Then
            RI = Session("WFReportInfo" & RDId)
        End If
        If Not RI Is Nothing Then
            Me.Title = miCom.GetWord(RI.Titulo)
        End If

        ' The cleanup control gets the same "WFReportInfo" & RDId key that was used to read the
        ' session entry.
        If miCom.Habilitado("CONFIG_LIMPIAR_SESSION_CONTIMEOUT") And Not RI Is Nothing Then
            Mybody.Controls.Add(cLimpiarVariablesDeSesionEnDesuso.CreateControl("WFReportInfo" & RDId, miCom))
        End If
    End Sub


    Protected Sub Page_LoadComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadComplete
        Try
            ' The viewer is built only on the first request. Postbacks leave the viewer as it
            ' already is.
            If IsPostBack = True Then
                Exit Sub
            Else

                ' Without a cReportInfo from either source there is nothing to render, so the
                ' error is logged and shown and the viewer is hidden.
                If RI Is Nothing Then
                    Dim sMsg = miCom.GetWord("¬Error al generar el informe") & ":" & miCom.GetWord("¬Faltan datos para generar el informe")
                    Call cUtilMisc.LogErrorYAlert(Me, sMsg, miCom, , Me.Page, "MyBody")
                    MiReportViewer.Style("display") = "none"
                    Exit Sub
                End If
                cUtilReport.ContruirReportViewer(MiReportViewer, Me, RI, cUtilReport.ModoPresentacionReporte.Web, Nothing)
            End If

        Catch ex As Exception
            cUtilMisc.LogExcepcionYAlert(Me, ex, miCom, miCom.GetWord("¬Error al generar el informe"), Me.Page, "MyBody")
        End Try
    End Sub


    ''' <summary>
    ''' Maps a rendering type name to a file extension. "Excel" gives ".xls" and "Word" gives
    ''' ".doc". Any other name is trimmed and lower-cased, so " PDF " gives ".pdf". A value that
    ''' IsNull reports as missing gives "".
    ''' </summary>
    Public Function Reporting2Extension(ByVal TipoReporting As String) As String
        If IsNull(TipoReporting) Then
            Return ""
        End If
        TipoReporting = TipoReporting.Trim.ToLower
        Select Case TipoReporting
            Case "excel"
                Return ".xls"
            Case "word"
                Return ".doc"
            Case Else
                Return "." & TipoReporting
        End Select
    End Function


End Class
