Imports _Comunes

Namespace _Apunte

    ''' <summary>A form of the form catalog, its fields and one of its records.</summary>
    Public Class cCatalogFormulario

        Public Enum eEstadoDeCargaDelFormulario
            SinCargar
            Estructura
            Datos
        End Enum

        Public ReadOnly cCom As cComunArea
        Public EstadoDecarga As eEstadoDeCargaDelFormulario = eEstadoDeCargaDelFormulario.SinCargar
        Public Id As Long
        Public Nombre As String
        Public Titulo As String
        Public Tabla As String
        Public IdRegistroDatos As String
        Public IdRegistroDatosPadre As String
        ''' <summary>The fields in their order, keyed by field name.</summary>
        Public CamposFormulario As New Collection

        Public Sub New(ByVal cCom As cComunArea)
            Me.cCom = cCom
        End Sub

        ''' <summary>Finds the form by name; False when there is none.</summary>
        Public Function LoadXNombre(ByVal NombreFormulario As String, ByVal ParamArray Opciones() As Object) As Boolean
            Dim cs As New cSelect_(cCom.BaseDatos, "SELECT [ID], [NOMBRE], [TITULO], [TABLA] FROM [_USB_CATFORMULARIOS] WHERE [NOMBRE] = @NOMBRE", "@NOMBRE", NombreFormulario)
            If cs.EOF Then Return False
            Id = CLng(cs.Campo("ID"))
            Nombre = cs.Campo("NOMBRE").ToString()
            Titulo = cs.Campo("TITULO").ToString()
            Tabla = cs.Campo("TABLA").ToString()
            Return True
        End Function

        ''' <summary>Loads the form's fields; a sub-form field's child form is loaded with its own.</summary>
        Public Function CargarEstructuraFormulario(ByVal ParamArray Opciones() As Object) As Boolean
            CamposFormulario.Clear()
            Dim cs As New cSelect_(cCom.BaseDatos, "SELECT [NOMBRE], [COLUMNA], [TITULO], [SUBFORMULARIO], [COLUMNAPADRE] FROM [_USB_CATCAMPOS] WHERE [IDFORMULARIO] = @ID ORDER BY [ORDEN]", "@ID", Id)
            Do While Not cs.EOF
                Dim campo As cCatalogProcesoCampo
                If cUtilCadena.IsNull(cs.Campo("SUBFORMULARIO")) Then
                    campo = New cCatalogProcesoCampo
                Else
                    Dim sub_ As New cCatalogProcesoCampo_Formulario
                    sub_.FomularioParaColumnas = New cCatalogFormulario(cCom)
                    If Not sub_.FomularioParaColumnas.LoadXNombre(cs.Campo("SUBFORMULARIO").ToString()) Then Return False
                    sub_.FomularioParaColumnas.CargarEstructuraFormulario()
                    sub_.ColumnaPadre = cs.Campo("COLUMNAPADRE").ToString()
                    campo = sub_
                End If
                campo.Formulario = Me
                campo.Nombre = cs.Campo("NOMBRE").ToString()
                campo.ColumnName = cs.Campo("COLUMNA").ToString()
                campo.Titulo = cs.Campo("TITULO").ToString()
                CamposFormulario.Add(campo, campo.Nombre)
                cs.MoveNext()
            Loop
            EstadoDecarga = eEstadoDeCargaDelFormulario.Estructura
            Return True
        End Function

        ''' <summary>
        ''' Reads the record with that ID into each field's MiDatoProceso. A record that is not
        ''' there is logged and thrown as cALVAVEXException with the log row's id.
        ''' </summary>
        Public Function CargarDatosDelformularioXId(ByVal IdRegistro As String, ByVal ParamArray Opciones() As Object) As Boolean
            Dim cs As New cSelect_(cCom.BaseDatos, "SELECT * FROM [" & Tabla & "] WHERE [ID] = @ID", "@ID", IdRegistro)
            If cs.EOF Then
                Dim mensaje As String = cCom.GetWord("¬No existe el registro") & " " & IdRegistro & " " & cCom.GetWord("¬del formulario") & " " & Nombre
                Throw New cALVAVEXException(mensaje, cCom.Log(mensaje, "ERROR"))
            End If
            For Each campo As cCatalogProcesoCampo In CamposFormulario
                If cs.Tabla.Columns.Contains(campo.ColumnName) Then campo.MiDatoProceso.Valor = cs.Campo(campo.ColumnName)
            Next
            IdRegistroDatos = IdRegistro
            EstadoDecarga = eEstadoDeCargaDelFormulario.Datos
            Return True
        End Function

        ''' <summary>The name of the field of that column; the column itself when no field has it.</summary>
        Public Function NombreCampoXNombrecolumna(ByVal Columna As String) As String
            For Each campo As cCatalogProcesoCampo In CamposFormulario
                If String.Equals(campo.ColumnName, Columna, StringComparison.OrdinalIgnoreCase) Then Return campo.Nombre
            Next
            Return Columna
        End Function

    End Class

End Namespace
