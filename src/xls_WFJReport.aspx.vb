Option Infer Off
Option Explicit On

Imports _Apunte
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports _Comunes.cFicheros
Imports System.Web.UI.WebControls.WebControl
Imports _Comunes
Imports System.Data.SqlClient
Imports _Comunes.cTrazas
Imports System.Web.HttpContext
Imports System.Web.Configuration
Imports System.Text.Encoding

Partial Class xls_WFJReport
    Inherits System.Web.UI.Page

#Region "REM"

    ''' <summary>
    ''' Report description used here only for the page title and the session cleanup control.
    ''' Page_Load sets it from the info value, or from session when identif is given.
    ''' </summary>
    Dim RI As cReportInfo = Nothing
#End Region



    Private miCom As cComunArea = Nothing
    Protected PreferenciasDeUsuario As cPreferenciasDeUsuario = Nothing

    Protected pUsuario As String = String.Empty
    Protected pPassword As String = String.Empty
    Protected pRutaInforme As String = String.Empty

    ''' <summary>
    ''' JavaScript template for the visualize call; Page_LoadComplete replaces each bracketed
    ''' marker. [SUSTITUIRXUSURIO] and [SUSTITUIRXUSUARIO] are separate markers: the first sits
    ''' inside the token string and the second is the auth name. The token settings are commented
    ''' out inside the script itself, so login goes by name and password.
    ''' </summary>
    Protected Const ScriptReport As String = " var authToken = encodeURIComponent('u=[SUSTITUIRXUSURIO]|r=ROLE_USER|o=organization_1|exp=[SUSTITUIRXFECHA]');   visualize({ " & vbCrLf &
        "              auth: { " & vbCrLf &
        "//               token: authToken," & vbCrLf &
        "//               preAuth: true," & vbCrLf &
        "//               tokenName: 'pp'" & vbCrLf &
        "               name: '[SUSTITUIRXUSUARIO]'," & vbCrLf &
        "               password: '[SUSTITUIRXPASSWORD]', " & vbCrLf &
        "               organization: 'organization_1' " & vbCrLf &
        "            }" & vbCrLf &
        "        }, function (v) {           " & vbCrLf &
        "        //render report from provided resource" & vbCrLf &
        "          v('#container').report({ " & vbCrLf &
        "             resource: '[SUSTITUIRXRUTAINFORME]', " & vbCrLf &
        "             error: handleError " & vbCrLf &
        "            }); " & vbCrLf &
        "        //show error " & vbCrLf &
        "        function handleError(err) { " & vbCrLf &
        "                alert(err.message); " & vbCrLf &
        "         } " & vbCrLf &
        "        }); "


#Region "Metodos Eventos"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.Mybody.Attributes.Remove("onload")    '' no necesita esto 
        miCom = cUtilMisc.PrepararPagina_(Me, PreferenciasDeUsuario, False, True, True, True, False, 0, True)
        cUtilMisc.AplicarconfiguracionPagina(miCom, Me)

        Dim identif As String
        Dim informe As String = Request.QueryString("info")

        identif = Request.QueryString("identif")

        pUsuario = Request.QueryString("us")
        pPassword = Request.QueryString("ps")
        pRutaInforme = Request.QueryString("rinf")


        If Not cUtilCadena.IsNull(informe) Then

            RI = New cReportInfo(miCom, informe, True)

        End If


        ' Checked after info, so when both values are present the session object wins. A missing
        ' session entry leaves RI as Nothing, which skips the title and the cleanup control.
        If Not cUtilCadena.IsNull(identif) Then

            RI = CType(Session("WFReportInfo" & identif), cReportInfo)

        End If
        If RI IsNot Nothing Then Me.Title = miCom.GetWord(RI.Titulo, Nothing)

        ' The cleanup control is keyed by the same WFReportInfo plus identif session name read
        ' above.
        If miCom.Habilitado("CONFIG_LIMPIAR_SESSION_CONTIMEOUT") And Not RI Is Nothing Then
            Me.Mybody.Controls.Add(cLimpiarVariablesDeSesionEnDesuso.CreateControl("WFReportInfo" & identif, miCom))

        End If

    End Sub

    ''' <summary>
    ''' Runs after Load has filled the user, password and report path fields, then adds the finished
    ''' script to the page under the key jasper.
    ''' </summary>
    Protected Sub Page_LoadComplete(ByVal sender As Object, ByVal e As EventArgs) Handles Me.LoadComplete


        Try

            ' JavaScriptStringEncode escapes quotes and backslashes so each value stays inside its
            ' single-quoted literal in the template.
            Dim sScript As String = ScriptReport.Replace("[SUSTITUIRXUSURIO]", HttpUtility.JavaScriptStringEncode(pUsuario))

            sScript = sScript.Replace("[SUSTITUIRXUSUARIO]", HttpUtility.JavaScriptStringEncode(pUsuario))

            sScript = sScript.Replace("[SUSTITUIRXPASSWORD]", HttpUtility.JavaScriptStringEncode(pPassword))

            sScript = sScript.Replace("[SUSTITUIRXRUTAINFORME]", HttpUtility.JavaScriptStringEncode(pRutaInforme))

            ' Token expiry is eight hours after the server's local time, written as yyyyMMddHHmmss
            ' on a 24-hour clock.
            sScript = sScript.Replace("[SUSTITUIRXFECHA]", Date.Now.AddHours(8).ToString("yyyyMMddHHmmss"))

            Me.Controls.Add(cUtilMisc.fAux_Script(sScript, "jasper"))

        Catch ex As Exception
            ' Any failure while building the script is logged and shown as a localized alert
            ' inside MyBody.
            cUtilMisc.LogExcepcionYAlert(Me, ex, miCom, miCom.GetWord("¬Error al generar el informe", Nothing), Me.Page, "MyBody")

        End Try

    End Sub

#End Region

End Class
