Imports System.Configuration
Imports MySql.Data.MySqlClient
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs SQL on the MariaDB server of CSMYSSQL, where the tests write their rows: antrian holds
''' the status table, simrs the tables behind the SQL Server stand-in's procedures.
''' </summary>
Module Db
    Public Function Query(ByVal sql As String, ParamArray values() As Object) As DataTable
        Dim table As New DataTable
        Using con As New MySqlConnection(ConfigurationManager.AppSettings("CSMYSSQL"))
            Using cmd As New MySqlCommand(sql, con)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("?p" & i, values(i))
                Next
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(table)
                End Using
            End Using
        End Using
        Return table
    End Function
End Module
