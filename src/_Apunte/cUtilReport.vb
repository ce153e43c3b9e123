Imports _Comunes
Imports Microsoft.Reporting.WebForms

Namespace _Apunte

    Public Class cUtilReport

        Public Enum ModoPresentacionReporte
            Web
        End Enum

        ''' <summary>Sets the viewer up as a local report: display name, and the report's data.</summary>
        Public Shared Sub ContruirReportViewer(ByVal Visor As ReportViewer, ByVal Pagina As Page, ByVal Info As cReportInfo, ByVal Modo As ModoPresentacionReporte, ByVal Parametros As Object)
            ' A cReportInfo whose name was not found in the catalog has no Sql, so it fails here
            ' with the report's name.
            If cUtilCadena.IsNull(Info.Sql) Then Throw New Exception(Info.cCom.GetWord("¬No existe el informe") & " " & Info.Nombre)
            Visor.ProcessingMode = ProcessingMode.Local
            Visor.LocalReport.DisplayName = Info.cCom.GetWord(Info.Titulo)
            ' Clearing first means that setting up the same viewer again does not keep the earlier
            ' data source.
            Visor.LocalReport.DataSources.Clear()
            ' The data source takes the report's name, so the report definition's dataset must be
            ' named the same for the local report to bind it.
            Visor.LocalReport.DataSources.Add(New ReportDataSource(Info.Nombre, New cSelect_(Info.cCom.BaseDatos, Info.Sql).Tabla))
        End Sub

    End Class

End Namespace
