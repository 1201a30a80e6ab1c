Imports System.Configuration
Imports Npgsql

Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Reads the lab database (PostgreSQL, connection string "LabResultDB" of web.config) for the BLL classes.
    ''' </summary>
    Friend Module DataAccess

        ''' <summary>Runs a query whose values are passed as @p0, @p1, ... and returns its rows.</summary>
        Function GetTable(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Dim dt As New DataTable
            Using con As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("LabResultDB").ConnectionString)
                Using cmd As New NpgsqlCommand(sql, con)
                    For i As Integer = 0 To values.Length - 1
                        cmd.Parameters.AddWithValue("p" & i, If(values(i), DBNull.Value))
                    Next
                    Using da As New NpgsqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                End Using
            End Using
            Return dt
        End Function

        ''' <summary>Runs a statement whose values are passed as @p0, @p1, ... and returns the rows it touched.</summary>
        Function Execute(ByVal sql As String, ByVal ParamArray values() As Object) As Integer
            Using con As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("LabResultDB").ConnectionString)
                con.Open()
                Using cmd As New NpgsqlCommand(sql, con)
                    For i As Integer = 0 To values.Length - 1
                        cmd.Parameters.AddWithValue("p" & i, If(values(i), DBNull.Value))
                    Next
                    Return cmd.ExecuteNonQuery()
                End Using
            End Using
        End Function

        ''' <summary>
        ''' The codes of a list as the page passes it, quoted ('1','2') or bare (1,2), as a text array
        ''' for "= ANY(@pN)".
        ''' </summary>
        Function CodeList(ByVal codes As Object) As String()
            If codes Is Nothing OrElse IsDBNull(codes) Then Return New String() {}
            Return codes.ToString.Split(","c).Select(Function(c) c.Trim.Trim("'"c).Trim).Where(Function(c) c <> "").ToArray
        End Function

    End Module

End Namespace
