Namespace _Apunte

    ''' <summary>What an Excel import reads and where it puts it, as xls_WFExcel2Plan sets it.</summary>
    Public Class cExcel2PlanInfo

        Public RutaFichero As String
        Public IdRegistroLeerFichero As String
        Public IdRegistroImportarDatos As String
        Public NombreFichero As String
        Public NBTabla As String
        Public NBCampoFichero As String
        Public NBCampofiltro As String
        Public EXHojaExcel As String
        ''' <summary>The column letters to read, separated by commas; all when empty.</summary>
        Public ExColumnasExcel As String
        Public ExSPImportar As String
        ''' <summary>Rows are counted from 1, as Excel shows them.</summary>
        Public FilaCabecera As Integer = 1
        ''' <summary>How many columns are read at the most.</summary>
        Public UltimaColumna As String
        ''' <summary>How many rows are imported at the most; 0, all.</summary>
        Public NumFilas As Integer = 0
        Public ComenzarPorFila As Integer = 2
        ''' <summary>Reading stops after this many empty rows in a row; 0, at the sheet's end.</summary>
        Public FilasCortarLectura As Integer = 0
        Public cerrarNav As String
        Public FORMNombre As String
        Public FORMCampo As String

    End Class

End Namespace
