Imports Npgsql

Namespace Cylaza.Mediware.CAS.Core

    ' Runs one query on the database named by the "MRD" connection string and returns its rows.
    ' Values are passed as @p0, @p1, ... in the order given.
    Public Class DataAccess

        Public Shared Function GetDataTable(ByVal sSql As String, ByVal ParamArray values() As Object) As DataTable
            Dim dt As New DataTable
            Using con As New NpgsqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("MRD").ConnectionString)
                Using cmd As New NpgsqlCommand(sSql, con)
                    For i As Integer = 0 To values.Length - 1
                        cmd.Parameters.AddWithValue("p" & i, If(values(i), DBNull.Value))
                    Next
                    Using adapter As New NpgsqlDataAdapter(cmd)
                        adapter.Fill(dt)
                    End Using
                End Using
            End Using
            Return dt
        End Function

    End Class

End Namespace
