Imports System.Configuration
Imports Npgsql

Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>Runs the BLL classes' SQL on the database named by the CASConnection setting.</summary>
    Friend Module DataAccess

        ''' <summary>Fills a table from strSql, whose @p0, @p1, ... take the values in order.</summary>
        Friend Function GetTable(ByVal strSql As String, ByVal ParamArray objValues() As Object) As DataTable
            Dim dtResult As New DataTable
            Using objCommand As NpgsqlCommand = NewCommand(strSql, objValues)
                Using objAdapter As New NpgsqlDataAdapter(objCommand)
                    objAdapter.Fill(dtResult)
                End Using
                objCommand.Connection.Dispose()
            End Using
            Return dtResult
        End Function

        Friend Function Execute(ByVal strSql As String, ByVal ParamArray objValues() As Object) As Integer
            Using objCommand As NpgsqlCommand = NewCommand(strSql, objValues)
                objCommand.Connection.Open()
                Execute = objCommand.ExecuteNonQuery()
                objCommand.Connection.Dispose()
            End Using
        End Function

        Private Function NewCommand(ByVal strSql As String, ByVal objValues() As Object) As NpgsqlCommand
            Dim objConnection As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("CASConnection").ConnectionString)
            Dim objCommand As New NpgsqlCommand(strSql, objConnection)
            For intIndex As Integer = 0 To objValues.Length - 1
                objCommand.Parameters.AddWithValue("p" & intIndex, If(objValues(intIndex), DBNull.Value))
            Next
            Return objCommand
        End Function

    End Module

End Namespace
