Imports System.Data.SqlClient

Namespace _Comunes

    ''' <summary>
    ''' Every result set of a query. With ForzarRollback the query runs in a transaction that is
    ''' rolled back, so what it changes is seen by the query alone.
    ''' </summary>
    Public Class cSelectDataset_

        Public ForzarRollback As Boolean = False
        ''' <summary>The query gave at least one result set.</summary>
        Public ContieneAlgunResultado As Boolean = False
        ''' <summary>The result sets, Nothing when none of them holds a row.</summary>
        Public Dataset As DataSet = Nothing

        Public Sub OpenDataset(ByVal BaseDatos As SqlConnection, ByVal Sql As String)
            Dim ds As New DataSet
            If ForzarRollback Then Ejecutar(BaseDatos, "BEGIN TRANSACTION")
            Try
                Using cmd As New SqlCommand(Sql, BaseDatos), da As New SqlDataAdapter(cmd)
                    da.Fill(ds)
                End Using
            Finally
                If ForzarRollback Then Ejecutar(BaseDatos, "ROLLBACK TRANSACTION")
            End Try
            ContieneAlgunResultado = ds.Tables.Count > 0
            For Each dt As DataTable In ds.Tables
                If dt.Rows.Count > 0 Then Dataset = ds
            Next
        End Sub

        Public Sub Close()
            Dataset = Nothing
        End Sub

        Private Shared Sub Ejecutar(ByVal BaseDatos As SqlConnection, ByVal Sql As String)
            Using cmd As New SqlCommand(Sql, BaseDatos)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

    End Class

End Namespace
