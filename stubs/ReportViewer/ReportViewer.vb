' STAND-IN: the ReportViewer web control is not served by NuGet here. This plain renderer keeps
' only the members that the pages call and shows the report's display name and each data
' source's rows as an HTML table, at the size it was given.
Namespace Microsoft.Reporting.WebForms

    Public Enum ProcessingMode
        Local
        Remote
    End Enum

    Public Class ReportDataSource
        Public Property Name As String
        Public Property Value As Object

        Public Sub New(ByVal name As String, ByVal value As Object)
            Me.Name = name
            Me.Value = value
        End Sub
    End Class

    Public Class LocalReport
        Public Property DisplayName As String = ""
        Public ReadOnly Property DataSources As New List(Of ReportDataSource)
    End Class

    Public Class ReportViewer
        Inherits WebControls.WebControl

        Public Property ProcessingMode As ProcessingMode = ProcessingMode.Local
        Public Property SizeToReportContent As Boolean = True
        Public ReadOnly Property LocalReport As New LocalReport

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            writer.Write("<h3>" & HttpUtility.HtmlEncode(LocalReport.DisplayName) & "</h3>")
            For Each ds As ReportDataSource In LocalReport.DataSources
                Dim dt As DataTable = TryCast(ds.Value, DataTable)
                If dt Is Nothing Then Continue For
                writer.Write("<table class=""" & HttpUtility.HtmlAttributeEncode(ds.Name) & """><tr>")
                For Each dc As DataColumn In dt.Columns
                    writer.Write("<th>" & HttpUtility.HtmlEncode(dc.ColumnName) & "</th>")
                Next
                writer.Write("</tr>")
                For Each dr As DataRow In dt.Rows
                    writer.Write("<tr>")
                    For Each o As Object In dr.ItemArray
                        writer.Write("<td>" & HttpUtility.HtmlEncode(o.ToString()) & "</td>")
                    Next
                    writer.Write("</tr>")
                Next
                writer.Write("</table>")
            Next
        End Sub
    End Class

End Namespace
