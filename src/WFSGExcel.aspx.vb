Imports _Comunes
Imports _Apunte
Imports _Apunte.cDatoProcesoArchivo
Imports _Apunte.cUtilmisc
Imports _Apunte.cReportInfo
Imports _Apunte.cSaveDocument
Imports _Apunte.Reporting

Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Class WFSGExcel
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Private miCom As cComunArea = Nothing
    Private mensaje As String = String.Empty
    Protected PreferenciasDeUsuario As cPreferenciasDeUsuario = Nothing

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        MyBody.Attributes.Remove("onload")
        miCom = cUtilMisc.PrepararPagina_(Me.Page, PreferenciasDeUsuario, False, True, True, True, False, 0, True)
        cUtilMisc.AplicarconfiguracionPagina(miCom, Me.Page)

        ' The SQL arrives encrypted in session and is removed at once, so each stored statement
        ' serves a single download. A missing value, or one that fails to decrypt, ends the
        ' request with no output and no alert.
        Dim Sql As String = Session("TmpVSession")
        Session.Remove("TmpVSession")

        If String.IsNullOrEmpty(Sql) Then
            Exit Sub
        End If

        Try
            Sql = cUtilCrypto.FastDecrypt(Sql, "WFSGExcel.aspx")
        Catch ex As Exception
            Exit Sub
        End Try

        ' Passing True sets ForzarRollback on the dataset helper. When the result is Nothing, an
        ' alert has already been logged and the page renders normally instead of producing a file.
        Dim TablaResultados As HtmlControls.HtmlGenericControl = EjecutarSQLYConstruirTablaDeResultados(Sql, True)
        If TablaResultados Is Nothing Then
            Exit Sub
        End If

        ' The response body is replaced by the rendered HTML table, sent as an Excel-typed
        ' attachment named Selector.xls. Response.End stops the rest of the page lifecycle, so no
        ' page markup follows the table.
        Response.Clear()
        Response.Buffer = True
        Response.ContentType = "application/vnd.ms-excel"
        Response.Charset = "UTF-8"
        Response.ContentEncoding = System.Text.Encoding.Default
        Response.AddHeader("Content-Disposition", "attachment;filename=Selector.xls")

        Me.EnableViewState = False

        Dim SWriter As New System.IO.StringWriter
        Dim HTMLWriter As New HtmlTextWriter(SWriter)


        TablaResultados.RenderControl(HTMLWriter)

        Response.Write(SWriter.ToString)
        Response.Flush()
        Response.End()

    End Sub

    ''' <summary>
    ''' Runs the statement and returns a div that holds one HTML table for each returned DataTable
    ''' that has rows. It returns Nothing, after logging and alerting, when nothing came back or an
    ''' exception occurred.
    ''' </summary>
    Protected Function EjecutarSQLYConstruirTablaDeResultados(ByVal Sql As String, ByVal ForzarRollback As Boolean) As HtmlControls.HtmlGenericControl
        Try

            Dim CSD As New cSelectDataset_
            CSD.ForzarRollback = ForzarRollback

            CSD.OpenDataset(miCom.BaseDatos, Sql)
            Dim gvControl As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
            ' A false ContieneAlgunResultado and a dataset with no tables are both treated as an
            ' empty search.
            If CSD.ContieneAlgunResultado Then
                If CSD.Dataset Is Nothing OrElse CSD.Dataset.Tables.Count <= 0 Then
                    Call cUtilMisc.LogErrorYAlert(Me, miCom.GetWord("¬La búsqueda no ha producido ningún resultado"), miCom, , Page, "MyBody")
                    Return Nothing
                End If

                For Each DT As System.Data.DataTable In CSD.Dataset.Tables
                    'crear tabla de resultados
                    CrearTablaDeResultados(DT, gvControl)
                Next

            Else
                Call cUtilMisc.LogErrorYAlert(Me, miCom.GetWord("¬La búsqueda no ha producido ningún resultado"), miCom, , Page, "MyBody")
                Return Nothing
            End If
            CSD.Close()
            Return gvControl
        Catch ex As Exception
            Call cUtilMisc.LogExcepcionYAlert(Me, ex, miCom, "EjecutarSQLYConstruirTablaDeResultados", Page, "MyBody")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True only for boxed Int16, Int32, Int64, UInt16, UInt32, UInt64, Single, Double and
    ''' Decimal values. Nothing, DBNull, strings, dates, Boolean and Byte values all give False.
    ''' </summary>
    Public Shared Function EsNumero(ByVal O As Object) As Boolean
        If O Is Nothing Then Return False
        If TypeOf (O) Is Int32 Then Return True
        If TypeOf (O) Is Int64 Then Return True
        If TypeOf (O) Is Double Then Return True
        If TypeOf (O) Is UInt64 Then Return True
        If TypeOf (O) Is UInt16 Then Return True
        If TypeOf (O) Is UInt32 Then Return True
        If TypeOf (O) Is Decimal Then Return True
        If TypeOf (O) Is Int16 Then Return True
        If TypeOf (O) Is Single Then Return True
        Return False
    End Function

    ''' <summary>
    ''' A DataTable with no rows adds nothing to the container, not even a header row.
    ''' </summary>
    Protected Sub CrearTablaDeResultados(ByRef DT As DataTable, ByRef ControlContenedor As Control)
        If DT.Rows.Count > 0 Then
            '' Insertemos una TABLE en un elemento DIV runat="server"
            Dim TabTabla As New Web.UI.WebControls.Table
            TabTabla.Style("overflow") = "visible"
            TabTabla.CellPadding = 1
            TabTabla.CellSpacing = 1
            TabTabla.BorderStyle = BorderStyle.Solid
            TabTabla.BorderColor = Drawing.Color.Black
            ' The first row lists the column names, centred on a light grey background with black
            ' borders.
            Dim TR As New TableRow
            TabTabla.Rows.Add(TR)
            TR.Style("text-align") = "center"
            For Each DC As DataColumn In DT.Columns
                Dim TC As New TableCell
                TR.Cells.Add(TC)
                TC.Text = DC.ColumnName
                TC.BackColor = Drawing.Color.LightGray
                TC.BorderStyle = BorderStyle.Solid
                TC.BorderColor = Drawing.Color.Black
                TC.HorizontalAlign = HorizontalAlign.Center
                TC.VerticalAlign = WebControls.VerticalAlign.Top
                'centrado, con color de fondo
            Next
            Dim EsPar As Boolean = False
            Dim celda As TableCell
            For Each DR As DataRow In DT.Rows
                Dim row As New TableRow
                TabTabla.Rows.Add(row)
                For Each DC As DataColumn In DT.Columns
                    celda = New TableCell
                    row.Cells.Add(celda)

                    'curiosamente, el cast de O a ToString hace que cuando el valor es nothing, devuelva String.empty, con lo que luego no se puede discriminar y alinear a la derecha

                    Dim O As Object = DR(DC.ColumnName)
                    ' DBNull values render as empty text, and EsNumero returns False for them, so
                    ' they get the text format below.
                    celda.Text = O.ToString
                    ' Non-numeric cells get the Excel text format "\@;", so a value such as
                    ' "00123" keeps its leading zeros instead of being read as 123. Numeric cells
                    ' keep Excel's default format.
                    If EsNumero(O) = False Then celda.Style("mso-number-format") = "\@;"

                    celda.Style("border-style") = "solid"
                    celda.Style("vertical-align") = "top"
                    celda.Style("border-color") = "#000000"


                Next
            Next

            ControlContenedor.Controls.Add(TabTabla)
        End If

    End Sub

End Class
