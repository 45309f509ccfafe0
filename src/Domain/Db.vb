Namespace Cylaza.Mediware.CAS.Domain

    ' Reads the hospital system's database (PostgreSQL here) into a DataTable; values go in as @p0, @p1, ...
    Friend Module Db
        Function Fill(ByVal sSQL As String, ByVal ParamArray values() As Object) As DataTable
            Dim dt As New DataTable
            Using con As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("CSSD").ConnectionString)
                Dim cmd As New NpgsqlCommand(sSQL, con)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, values(i))
                Next
                Call New NpgsqlDataAdapter(cmd).Fill(dt)
            End Using
            Return dt
        End Function
    End Module
End Namespace
