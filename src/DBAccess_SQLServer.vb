Imports System.Configuration
Imports System.Data.SqlClient

''' <summary>
''' Runs stored-procedure commands on the company database named by Entity. Errors go to the caller.
''' </summary>
Public Class DBAccess_SQLServer

    Private Function OpenConnection(ByVal Entity As String) As SqlConnection
        Dim builder As New SqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings("SQLConnection").ConnectionString)
        ' An empty Entity keeps the database the connection string names.
        If Entity <> "" Then builder.InitialCatalog = Entity
        Dim con As New SqlConnection(builder.ConnectionString)
        con.Open()
        Return con
    End Function

    Public Function getValueFromSP(ByVal cmd As SqlCommand, ByVal Entity As String) As DataTable
        Return getValueFromSP_DataSet(cmd, Entity).Tables(0)
    End Function

    Public Function getValueFromSP_DataSet(ByVal cmd As SqlCommand, ByVal Entity As String) As DataSet
        Dim ds As New DataSet
        Using con As SqlConnection = OpenConnection(Entity)
            cmd.Connection = con
            Using da As New SqlDataAdapter(cmd)
                da.Fill(ds)
            End Using
        End Using
        ' A procedure that returns no rows set still answers an empty table.
        If ds.Tables.Count = 0 Then ds.Tables.Add()
        Return ds
    End Function

End Class
