Imports System.Configuration
Imports Npgsql

Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>Runs the BLL classes' SQL on the database named by the CASConnection setting.</summary>
    Friend Module DataAccess

        ''' <summary>Fills a table from strSql, whose @p0, @p1, ... take the values in order.</summary>
        Friend Function GetTable(ByVal strSql As String, ByVal ParamArray objValues() As Object) As DataTable
            Dim dtResult As New DataTable
            ' The adapter is given a connection that is not yet open. Fill opens it and closes it
            ' again. Using then disposes both the adapter and the connection once the table is
            ' filled.
            Using objConnection As NpgsqlConnection = NewConnection(), objAdapter As New NpgsqlDataAdapter(NewCommand(strSql, objConnection, objValues))
                objAdapter.Fill(dtResult)
            End Using
            Return dtResult
        End Function

        Friend Function Execute(ByVal strSql As String, ByVal ParamArray objValues() As Object) As Integer
            Using objConnection As NpgsqlConnection = NewConnection()
                ' ExecuteNonQuery needs an open connection, so it is opened here. The count of
                ' affected rows is returned, and the connection is still disposed when Return
                ' leaves the Using block.
                objConnection.Open()
                Return NewCommand(strSql, objConnection, objValues).ExecuteNonQuery()
            End Using
        End Function

        Private Function NewConnection() As NpgsqlConnection
            ' The connection string is read on every call. If the CASConnection entry is missing,
            ' the lookup gives Nothing and reading ConnectionString throws.
            Return New NpgsqlConnection(ConfigurationManager.ConnectionStrings("CASConnection").ConnectionString)
        End Function

        Private Function NewCommand(ByVal strSql As String, ByVal objConnection As NpgsqlConnection, ByVal objValues() As Object) As NpgsqlCommand
            Dim objCommand As New NpgsqlCommand(strSql, objConnection)
            For intIndex As Integer = 0 To objValues.Length - 1
                ' Names p0, p1, ... follow argument order to match @p0, @p1 in the SQL. Nothing
                ' becomes DBNull.Value, so GetTable(sql, "A", Nothing) binds p0 = "A" and p1 =
                ' NULL. With no arguments, the loop runs 0 To -1 and adds nothing.
                objCommand.Parameters.AddWithValue("p" & intIndex, If(objValues(intIndex), DBNull.Value))
            Next
            Return objCommand
        End Function

    End Module

End Namespace
