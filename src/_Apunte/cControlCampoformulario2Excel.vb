Imports _Comunes

Namespace _Apunte

    ''' <summary>
    ''' The grid of a sub-form field, for export: its rows (Sel) are those of the SQL that the
    ''' caller gave when there is one, else the child form's records of the parent record.
    ''' </summary>
    Public Class cControlCampoformulario2Excel

        Private ReadOnly pSql As String
        Public Property CampoFormulario As cCatalogProcesoCampo_Formulario
        Public NombreCampoDatos As String
        Public NombreControl As String
        Public DatoProceso As cDatoProceso
        Public Visible As Boolean = True
        Public Sel As cSelect_

        Public Sub New(ByVal Pagina As Page, ByVal Sql As String)
            pSql = Sql
        End Sub

        Public ReadOnly Property CampoForm() As cCatalogProcesoCampo_Formulario
            Get
                Return CampoFormulario
            End Get
        End Property

        ''' <summary>Loads the grid's rows and puts them into the container as an HTML table.</summary>
        Public Sub AddControls_Generico(ByVal Contenedor As Control, ByVal ParamArray Opciones() As Object)
            Dim hijo As cCatalogFormulario = CampoForm.FomularioParaColumnas
            If cUtilCadena.IsNull(pSql) Then
                Sel = New cSelect_(hijo.cCom.BaseDatos, "SELECT * FROM [" & hijo.Tabla & "] WHERE [" & CampoForm.ColumnaPadre & "] = @ID ORDER BY [ID]", "@ID", CampoForm.Formulario.IdRegistroDatos)
            Else
                Sel = New cSelect_(hijo.cCom.BaseDatos, pSql)
            End If
            If Visible Then Contenedor.Controls.Add(cUtilMisc.TablaHtml(Cabeceras(CampoForm), Filas(CampoForm, Sel)))
        End Sub

        ''' <summary>The titles of the child form's fields.</summary>
        Public Shared Function Cabeceras(ByVal Campo As cCatalogProcesoCampo_Formulario) As List(Of String)
            Dim l As New List(Of String)
            For Each c As cCatalogProcesoCampo In Campo.FomularioParaColumnas.CamposFormulario
                l.Add(c.Titulo)
            Next
            Return l
        End Function

        ''' <summary>A row per record of Sel, with the child fields' values in their order.</summary>
        Public Shared Function Filas(ByVal Campo As cCatalogProcesoCampo_Formulario, ByVal Sel As cSelect_) As List(Of Object())
            Dim l As New List(Of Object())
            For Each dr As DataRow In Sel.Tabla.Rows
                Dim f As New List(Of Object)
                For Each c As cCatalogProcesoCampo In Campo.FomularioParaColumnas.CamposFormulario
                    f.Add(If(Sel.Tabla.Columns.Contains(c.ColumnName), dr(c.ColumnName), DBNull.Value))
                Next
                l.Add(f.ToArray())
            Next
            Return l
        End Function

    End Class

End Namespace
