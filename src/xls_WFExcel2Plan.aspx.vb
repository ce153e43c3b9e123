Option Infer Off
Option Explicit On

Imports _Apunte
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

Partial Class xls_WFExcel2Plan
    Inherits System.Web.UI.Page
    Private cCom As cComunArea
    Private Ex2Plinfo As New cExcel2PlanInfo
    Protected PreferenciasDeUsuario As cPreferenciasDeUsuario = Nothing
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Try
            cCom = cUtilMisc.PrepararPagina_(Me, PreferenciasDeUsuario, False, False, True, True, True, 0, True)
            If cCom Is Nothing Then Exit Sub


            Dim valor As String = ""
            ''Recupero las variables que me ha mandado
            Ex2Plinfo.RutaFichero = Request.QueryString("ParametroRutaFichero")
            Ex2Plinfo.RutaFichero = Server.UrlEncode(Ex2Plinfo.RutaFichero)
            Ex2Plinfo.IdRegistroLeerFichero = Request.QueryString("IdFichero") ''id del registro de fichero
            Ex2Plinfo.IdRegistroImportarDatos = Request.QueryString("idImportar") ''id del registro de fichero
            valor = Request.QueryString("ID")

            If Not cUtilCadena.IsNull(valor) Then
                Ex2Plinfo.IdRegistroLeerFichero = Request.QueryString("ID") ''id del registro de fichero
                Ex2Plinfo.IdRegistroImportarDatos = Request.QueryString("ID") ''id del registro de fichero

            End If


            Ex2Plinfo.NombreFichero = Request.QueryString("NombreFichero") ''nb del fichero (valor del campo nb del fichero
            Ex2Plinfo.NombreFichero = Server.UrlEncode(Ex2Plinfo.NombreFichero)

            Ex2Plinfo.NBTabla = Request.QueryString("Tabla")  ''nombre de la tabla
            Ex2Plinfo.NBTabla = Server.UrlEncode(Ex2Plinfo.NBTabla)
            Ex2Plinfo.NBCampoFichero = Request.QueryString("CampoFichero")  ''nombre del campo documento
            Ex2Plinfo.NBCampoFichero = Server.UrlEncode(Ex2Plinfo.NBCampoFichero)
            Ex2Plinfo.NBCampofiltro = Request.QueryString("CampoFiltro")  ''nombre del campo documento
            Ex2Plinfo.NBCampofiltro = Server.UrlEncode(Ex2Plinfo.NBCampofiltro)

            Ex2Plinfo.EXHojaExcel = Request.QueryString("HojaExcel") ''nombre de la hoja a tratar
            Ex2Plinfo.EXHojaExcel = Server.UrlDecode(Ex2Plinfo.EXHojaExcel)

            Ex2Plinfo.ExColumnasExcel = Request.QueryString("ColumnasExcel") ''nombre de la hoja a tratar
            Ex2Plinfo.ExColumnasExcel = Server.UrlDecode(Ex2Plinfo.ExColumnasExcel)

            Ex2Plinfo.ExSPImportar = Request.QueryString("SPParaImportar") ''nombre de la hoja a tratar
            Ex2Plinfo.ExSPImportar = Server.UrlDecode(Ex2Plinfo.ExSPImportar)

            valor = Request.QueryString("FilaCabecera")

            If IsNumeric(valor) And Not cUtilCadena.IsNull(valor) Then

                Ex2Plinfo.FilaCabecera = CType(Val(valor), Integer)

            End If

            Ex2Plinfo.UltimaColumna = Request.QueryString("UltimaColumna") ''numero de columnas  
            valor = Request.QueryString("NumFilas")
            If IsNumeric(valor) And Not cUtilCadena.IsNull(valor) Then

                Ex2Plinfo.NumFilas = CType(Val(valor), Integer)
            End If ''numeros de filas a leer

            valor = Request.QueryString("ComenzarPorFila") ''comenzar en la celda
            If IsNumeric(valor) And Not cUtilCadena.IsNull(valor) Then

                Ex2Plinfo.ComenzarPorFila = CType(Val(valor), Integer)


            End If ''identifica la primera fila a leer


            valor = Request.QueryString("FilasCortarLectura") ''numero de veces consecutivas vacías , para detener la lectura
            If IsNumeric(valor) And Not cUtilCadena.IsNull(valor) Then

                Ex2Plinfo.FilasCortarLectura = CType(Val(valor), Integer)


            End If ''* -- No llevo mas la cuenta

            Ex2Plinfo.cerrarNav = Request.QueryString("cerrarNav") ''''1 cerrar la ventana de nav una vez hecho


            ''Parametros a modificar de campo coincidente en el formulario
            Ex2Plinfo.FORMNombre = Request.QueryString("Formulario") ''nb de la tabla
            Ex2Plinfo.FORMCampo = Request.QueryString("Campo") ''nb de la columna

            Dim xls_2_Plan As New cInterfaceExcelPlan(cUtilMisc.GetPhysycalTmpPath(cCom, Request.PhysicalApplicationPath), cCom, Ex2Plinfo)

            xls_2_Plan.ProcesarExcel()


            If Ex2Plinfo.cerrarNav = "1" Then

                Response.Write("<script languaje='javascript'>window.open('', '_self', '');window.close();</script>")

            End If

        Catch ex As Exception
            cCom.Log("WFExcel2Plan.aspx Excepcion:" & ex.Message, "ERROR", "", "")
            Response.Write("Se produjo un error:" & ex.Message)

        End Try


    End Sub

End Class
