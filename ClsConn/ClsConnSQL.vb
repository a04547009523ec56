Imports System.Configuration
Imports System.Data.SqlClient

''' <summary>
''' The programs' data access to SQL Server. The connection string is the appSettings key CSMSSQL
''' of the running program's config.
''' </summary>
Public Class ClsConnSQL

    ''' <summary>
    ''' Runs the stored procedure with the values as its parameters, in order, and returns every
    ''' result set in one DataSet. Errors reach the caller.
    ''' </summary>
    Public Function Spd_Gen(ByVal ProcName As String, ByVal ParamArray Values() As Object) As DataSet
        Dim ds As New DataSet
        Using con As New SqlConnection(ConfigurationManager.AppSettings("CSMSSQL"))
            Using cmd As New SqlCommand(ProcName, con)
                cmd.CommandType = CommandType.StoredProcedure
                If Values IsNot Nothing Then
                    ' Unnamed parameters bind to the procedure's parameters by position.
                    For i As Integer = 0 To Values.Length - 1
                        cmd.Parameters.AddWithValue("", If(Values(i), DBNull.Value))
                    Next
                End If
                Using da As New SqlDataAdapter(cmd)
                    da.Fill(ds)
                End Using
            End Using
        End Using
        Return ds
    End Function
End Class
