Imports _Comunes

Namespace _Apunte

    ''' <summary>A report of the report catalog. One that is not there has no Sql.</summary>
    Public Class cReportInfo

        Public ReadOnly cCom As cComunArea
        Public Nombre As String
        Public Titulo As String
        Public Sql As String

        ''' <summary>
        ''' With Cargar False, only cCom and Nombre are set.
        ''' </summary>
        Public Sub New(ByVal cCom As cComunArea, ByVal Nombre As String, ByVal Cargar As Boolean)
            Me.cCom = cCom
            Me.Nombre = Nombre
            If Not Cargar Then Return
            Dim cs As New cSelect_(cCom.BaseDatos, "SELECT [TITULO], [SQL] FROM [_USB_CATINFORMES] WHERE [NOMBRE] = @NOMBRE", "@NOMBRE", Nombre)
            ' A name that is not in the catalog leaves Titulo and Sql as Nothing.
            ' ContruirReportViewer then rejects it because Sql is empty.
            If cs.EOF Then Return
            Titulo = cs.Campo("TITULO").ToString()
            Sql = cs.Campo("SQL").ToString()
        End Sub

    End Class

End Namespace
