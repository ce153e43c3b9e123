Imports System.Configuration
Imports System.Web.UI.HtmlControls
Imports _Comunes

Namespace _Apunte

    Public Class cUtilMisc

        ''' <summary>
        ''' Prepares a page: the session's cComunArea (made, with its connection from Web.config,
        ''' when the session has none) and the user's preferences. The page's Opciones are not
        ''' read by this form of it.
        ''' </summary>
        Public Shared Function PrepararPagina_(ByVal Pagina As Page, ByRef Preferencias As cPreferenciasDeUsuario, ByVal ParamArray Opciones() As Object) As cComunArea
            Dim cCom As cComunArea = TryCast(Pagina.Session("VariablesGlobales"), cComunArea)
            If cCom Is Nothing Then
                Dim gestor As String = "", instancia As String = "", mensaje As String = ""
                Dim integrada As Boolean
                cCom = New cComunArea(_UtilPactiv.cUtilPactiv.ConexionInicialALaBaseDeDatos(ConfigurationManager.AppSettings, gestor, instancia, integrada, mensaje))
                Pagina.Session("VariablesGlobales") = cCom
            ElseIf cCom.BaseDatos.State <> ConnectionState.Open Then
                cCom.Reabrir()
            End If
            If Preferencias Is Nothing Then Preferencias = New cPreferenciasDeUsuario
            Return cCom
        End Function

        ''' <summary>Shows the page's title in the user's words.</summary>
        Public Shared Sub AplicarconfiguracionPagina(ByVal cCom As cComunArea, ByVal Pagina As Page)
            Pagina.Title = cCom.GetWord(Pagina.Title)
        End Sub

        ''' <summary>The application's folder for temporary files, made when missing.</summary>
        Public Shared Function GetPhysycalTmpPath(ByVal cCom As cComunArea, ByVal RutaAplicacion As String) As String
            Dim ruta As String = IO.Path.Combine(RutaAplicacion, "tmp") & IO.Path.DirectorySeparatorChar
            IO.Directory.CreateDirectory(ruta)
            Return ruta
        End Function

        ''' <summary>Sends the file as a download named Nombre and ends the request.</summary>
        Public Shared Sub OpenFile(ByVal Pagina As Page, ByVal Ruta As String, ByVal Nombre As String)
            Dim r As HttpResponse = Pagina.Response
            r.Clear()
            r.ContentType = "application/octet-stream"
            r.AddHeader("Content-Disposition", "attachment;filename=""" & Nombre & """")
            r.BinaryWrite(IO.File.ReadAllBytes(Ruta))
            Terminar(r)
        End Sub

        ''' <summary>Answers the request with the message alone.</summary>
        Public Shared Sub MensajeRedirect(ByVal Mensaje As String, ByVal Response As HttpResponse, ByVal Session As SessionState.HttpSessionState, ByVal Origen As String, ByVal ParamArray Opciones() As Object)
            Response.Clear()
            Response.Write(HttpUtility.HtmlEncode(Mensaje.TrimStart("¬"c)))
            Terminar(Response)
        End Sub

        ' Sends what the response holds and keeps the page's own markup out of it.
        Private Shared Sub Terminar(ByVal r As HttpResponse)
            r.Flush()
            r.SuppressContent = True
            HttpContext.Current.ApplicationInstance.CompleteRequest()
        End Sub

        ''' <summary>Logs the exception and answers with its message. Origen is a page or a text.</summary>
        Public Shared Sub LogExcepcionYRedirect(ByVal Origen As Object, ByVal ex As Exception, ByVal cCom As cComunArea, ByVal Donde As String, ByVal Pagina As Page)
            If cCom IsNot Nothing Then cCom.Log(Donde & ": " & ex.Message, "ERROR")
            MensajeRedirect(ex.Message, Pagina.Response, Pagina.Session, Donde)
        End Sub

        ''' <summary>Logs the error and puts an alert with it into the control IdControl.</summary>
        Public Shared Sub LogErrorYAlert(ByVal Origen As Page, ByVal Mensaje As String, ByVal cCom As cComunArea, Optional ByVal Donde As String = "", Optional ByVal Pagina As Page = Nothing, Optional ByVal IdControl As String = "")
            cCom.Log(Donde & ": " & Mensaje, "ERROR")
            Dim contenedor As Control = BuscarControl(If(Pagina, Origen), IdControl)
            contenedor.Controls.Add(fAux_Script("alert('" & HttpUtility.JavaScriptStringEncode(Mensaje) & "');", Nothing))
        End Sub

        Public Shared Sub LogExcepcionYAlert(ByVal Origen As Page, ByVal ex As Exception, ByVal cCom As cComunArea, Optional ByVal Donde As String = "", Optional ByVal Pagina As Page = Nothing, Optional ByVal IdControl As String = "")
            LogErrorYAlert(Origen, ex.Message, cCom, Donde, Pagina, IdControl)
        End Sub

        ' The control whose id is Id in any case (the pages spell Mybody and MyBody), else Padre.
        Private Shared Function BuscarControl(ByVal Padre As Control, ByVal Id As String) As Control
            For Each c As Control In Padre.Controls
                If String.Equals(c.ID, Id, StringComparison.OrdinalIgnoreCase) Then Return c
                Dim hallado As Control = BuscarControl(c, Id)
                If hallado IsNot c Then Return hallado
            Next
            Return Padre
        End Function

        ''' <summary>An HTML table: a header row of Cabeceras, then the rows, alternating CSSRow1/CSSRow2.</summary>
        Public Shared Function TablaHtml(ByVal Cabeceras As IList(Of String), ByVal Filas As IEnumerable(Of Object()), Optional ByVal CSSHead As String = "", Optional ByVal CSSRow1 As String = "", Optional ByVal CSSRow2 As String = "") As HtmlTable
            Dim t As New HtmlTable
            Dim tr As New HtmlTableRow
            tr.Attributes("class") = CSSHead
            For Each c As String In Cabeceras
                Dim th As New HtmlTableCell("th")
                th.InnerText = c
                tr.Cells.Add(th)
            Next
            t.Rows.Add(tr)
            For Each f As Object() In Filas
                tr = New HtmlTableRow
                tr.Attributes("class") = IIf(t.Rows.Count Mod 2 = 1, CSSRow1, CSSRow2)
                For Each v As Object In f
                    Dim td As New HtmlTableCell
                    td.InnerText = Convert.ToString(v)
                    tr.Cells.Add(td)
                Next
                t.Rows.Add(tr)
            Next
            Return t
        End Function

        Public Shared Function fAux_Script(ByVal Script As String, ByVal Id As String) As HtmlGenericControl
            Dim s As New HtmlGenericControl("script")
            s.ID = Id
            s.Attributes("type") = "text/javascript"
            s.InnerHtml = Script
            Return s
        End Function

    End Class

End Namespace
