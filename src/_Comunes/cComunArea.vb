Imports System.Data.SqlClient

Namespace _Comunes

    ''' <summary>
    ''' Common area of a user's session: the open database and the options, texts and log that
    ''' the pages use. It lives in the session under "VariablesGlobales".
    ''' </summary>
    Public Class cComunArea

        Public BaseDatos As SqlConnection

        Public Sub New(ByVal CadenaConexion As String)
            BaseDatos = New SqlConnection(CadenaConexion)
            BaseDatos.Open()
        End Sub

        Public Sub Reabrir()
            If BaseDatos.State <> ConnectionState.Closed Then BaseDatos.Close()
            BaseDatos.Open()
        End Sub

        ''' <summary>The value of an option of OPCIONES, String.Empty when there is none.</summary>
        Public Function GetOpcionValue(ByVal Clave As String) As String
            Dim cs As New cSelect_(BaseDatos, "SELECT [VALOR] FROM [OPCIONES] WHERE [CLAVE] = @CLAVE", "@CLAVE", Clave)
            If cs.EOF OrElse cUtilCadena.IsNull(cs.Campo(0)) Then Return String.Empty
            Return cs.Campo(0).ToString()
        End Function

        Public Function Get_ConfigValue2String(ByVal Clave As String, ByVal PorDefecto As String) As String
            Dim valor As String = GetOpcionValue(Clave)
            Return IIf(cUtilCadena.IsNull(valor), PorDefecto, valor)
        End Function

        Public Function Habilitado(ByVal Clave As String) As Boolean
            Return GetOpcionValue(Clave) = "1"
        End Function

        ''' <summary>The text to show; a leading ¬ only marks it for translation.</summary>
        Public Function GetWord(ByVal Texto As String, Optional ByVal Idioma As Object = Nothing) As String
            If Texto Is Nothing Then Return String.Empty
            Return Texto.TrimStart("¬"c)
        End Function

        ''' <summary>Writes a row of the log and returns its id.</summary>
        Public Function Log(ByVal Mensaje As String, ByVal Categoria As String, Optional ByVal Origen As String = "", Optional ByVal Detalle As String = "") As Long
            Using cmd As New SqlCommand("INSERT INTO [_USB_LOG] ([CATEGORIA], [MENSAJE]) VALUES (@CATEGORIA, @MENSAJE)", BaseDatos)
                cmd.Parameters.AddWithValue("@CATEGORIA", Categoria)
                cmd.Parameters.AddWithValue("@MENSAJE", Mensaje)
                cmd.ExecuteNonQuery()
            End Using
            Return CLng(New cSelect_(BaseDatos, "SELECT MAX([ID]) FROM [_USB_LOG]").Campo(0))
        End Function

        Public Sub BorrarLog(ByVal IdLog As Long)
            Using cmd As New SqlCommand("DELETE FROM [_USB_LOG] WHERE [ID] = @ID", BaseDatos)
                cmd.Parameters.AddWithValue("@ID", IdLog)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>A new file name in the application's tmp folder.</summary>
        Public Function CrearRutaTmpFile() As String
            Return _Apunte.cUtilMisc.GetPhysycalTmpPath(Me, HttpContext.Current.Request.PhysicalApplicationPath) & Guid.NewGuid().ToString("N") & ".tmp"
        End Function

    End Class

End Namespace
