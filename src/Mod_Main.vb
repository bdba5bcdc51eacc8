Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Web

Module Mod_Main

    ''' <summary>
    ''' Checks the caller's UserId, Password and Entity headers with GARROLIN_SP_Authenticate on the Entity's
    ''' database. On failure dtError holds the reason and the result is False.
    ''' </summary>
    Public Function Authenticate(ByVal Request As HttpRequestMessage, ByRef CardCode As String, ByRef UserId As String, ByRef Entity As String, ByRef dtError As DataTable) As Boolean
        Dim user As String = HeaderValue(Request, "UserId")
        Dim password As String = HeaderValue(Request, "Password")
        Dim company As String = HeaderValue(Request, "Entity")
        If user = "" Or password = "" Or company = "" Then
            dtError = getErrorTable("-2222", "UserId, Password and Entity are required.")
            Return False
        End If
        Try
            Dim cmd As New SqlCommand("GARROLIN_SP_Authenticate")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@UserId", user)
            cmd.Parameters.AddWithValue("@Password", password)
            Dim dt As DataTable = New DBAccess_SQLServer().getValueFromSP(cmd, company)
            If dt.Rows.Count = 0 Then
                dtError = getErrorTable("-2222", "Invalid UserId or Password.")
                Return False
            End If
            UserId = user
            CardCode = dt.Rows(0)("CardCode").ToString()
            Entity = company
            Return True
        Catch ex As Exception
            dtError = getErrorTable("-2222", ex.Message)
            Return False
        End Try
    End Function

    Private Function HeaderValue(ByVal Request As HttpRequestMessage, ByVal Name As String) As String
        Dim values As IEnumerable(Of String) = Nothing
        If Request.Headers.TryGetValues(Name, values) Then Return values.First().Trim()
        Return ""
    End Function

    Public Function getErrorTable(ByVal ReturnCode As String, ByVal ReturnMsg As String) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("ReturnCode")
        dt.Columns.Add("ReturnMsg")
        dt.Rows.Add(ReturnCode, ReturnMsg)
        Return dt
    End Function

    ''' <summary>
    ''' The value as HTML-encoded text; "" for Nothing and DBNull.
    ''' </summary>
    Public Function xssProtection(ByVal Value As Object) As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return ""
        Return HttpUtility.HtmlEncode(Value.ToString())
    End Function

    ''' <summary>
    ''' Runs the command on the Entity's database; a database error comes back as the error table.
    ''' </summary>
    Public Function Process_API(ByVal cmd As SqlCommand, ByVal Entity As String) As DataTable
        Try
            Return New DBAccess_SQLServer().getValueFromSP(cmd, Entity)
        Catch ex As Exception
            Return getErrorTable("-2222", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The XML text of the request items, passed to the procedures as @XML_Object.
    ''' </summary>
    Public Function GetXML(ByVal Items As Object) As String
        Dim writer As New IO.StringWriter
        Dim serializer As New Xml.Serialization.XmlSerializer(Items.GetType())
        serializer.Serialize(writer, Items)
        Return writer.ToString()
    End Function

End Module
