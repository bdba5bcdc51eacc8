Imports System.Net.Http
Imports Microsoft.Data.Sqlite
Imports Newtonsoft.Json.Linq
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Calls the site that ./run test started, as the portal does, and reads what the stand-ins stored.
''' </summary>
Public Module Site
    ''' <summary>
    ''' The path is appended as is, so callers pass paths beginning with "/"; the BELROTEC_URL
    ''' environment variable overrides the local default address.
    ''' </summary>
    Public ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("BELROTEC_URL"), "http://127.0.0.1:8080")
    ''' <summary>
    ''' One client serves every test, and the assembly attribute turns off parallel tests; the
    ''' 120-second timeout allows for slow jobs.
    ''' </summary>
    Private ReadOnly Client As New HttpClient With {.Timeout = TimeSpan.FromSeconds(120)}

    ''' <summary>
    ''' A header is left out when its argument is Nothing, so a test can call without credentials or
    ''' without an entity. Otherwise the dealer1 login and the DEMOCO entity are sent. Client.Send
    ''' blocks until the answer arrives.
    ''' </summary>
    Public Function Send(ByVal method As HttpMethod, ByVal path As String, Optional ByVal body As String = Nothing,
                         Optional ByVal user As String = "dealer1", Optional ByVal password As String = "dealer1pw",
                         Optional ByVal entity As String = "DEMOCO") As HttpResponseMessage
        Dim request As New HttpRequestMessage(method, BaseUrl & path)
        If user IsNot Nothing Then request.Headers.Add("UserId", user)
        If password IsNot Nothing Then request.Headers.Add("Password", password)
        If entity IsNot Nothing Then request.Headers.Add("Entity", entity)
        If body IsNot Nothing Then request.Content = New StringContent(body, Text.Encoding.UTF8, "application/json")
        Return Client.Send(request)
    End Function

    ''' <summary>The JSON table a job answers; the job must answer HTTP 200.</summary>
    Public Function Table(ByVal response As HttpResponseMessage) As JArray
        ' The body is read before the status check so that a failed assert shows both the status
        ' code and the server's text, for example "500 ...".
        Dim text As String = response.Content.ReadAsStringAsync().Result
        Assert.True(response.IsSuccessStatusCode, CInt(response.StatusCode) & " " & text)
        ' JArray.Parse throws when the answer is not a JSON array.
        Return JArray.Parse(text)
    End Function

    Public Function GetTable(ByVal path As String) As JArray
        Return Table(Send(HttpMethod.Get, path))
    End Function

    Public Function Post(ByVal path As String, ByVal body As Object) As JArray
        Return Table(Send(HttpMethod.Post, path, Newtonsoft.Json.JsonConvert.SerializeObject(body)))
    End Function

    Public Function PostAs(ByVal user As String, ByVal password As String, ByVal path As String, ByVal body As Object) As JArray
        ' Only the login changes here, and the entity header stays DEMOCO.
        Return Table(Send(HttpMethod.Post, path, Newtonsoft.Json.JsonConvert.SerializeObject(body), user, password))
    End Function

    ''' <summary>Asserts a ReturnCode / ReturnMsg answer and gives its message.</summary>
    Public Function Answer(ByVal rows As JArray, ByVal code As String) As String
        ' Exactly one row is required. The message is read first so that a code mismatch reports
        ' the server's own ReturnMsg.
        Assert.Equal(1, rows.Count)
        Dim message As String = rows(0)("ReturnMsg").ToString()
        Assert.True(code = rows(0)("ReturnCode").ToString(), message)
        Return message
    End Function

    ''' <summary>Runs a query on the company database's file; values as parameters @p0, @p1, ...</summary>
    Public Function Query(ByVal sql As String, ParamArray args() As Object) As DataTable
        ' BELROTEC_DATA must be set, and the file name matches the default DEMOCO entity.
        Dim path As String = IO.Path.Combine(Environment.GetEnvironmentVariable("BELROTEC_DATA"), "DEMOCO.db")
        Using con As New SqliteConnection("Data Source=" & path)
            con.Open()
            Using cmd As SqliteCommand = con.CreateCommand()
                cmd.CommandText = sql
                ' For example, Query("SELECT a FROM t WHERE b=@p0 AND c=@p1", x, y) binds x and y
                ' in order.
                For i As Integer = 0 To args.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, args(i))
                Next
                Dim dt As New DataTable
                ' Load copies every row, so the table stays usable after the connection closes.
                dt.Load(cmd.ExecuteReader())
                Return dt
            End Using
        End Using
    End Function

    Public Function Scalar(ByVal sql As String, ParamArray args() As Object) As Object
        Dim dt As DataTable = Query(sql, args)
        ' The result is Nothing when there are no rows, but a stored NULL comes back as
        ' DBNull.Value.
        Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0)(0))
    End Function
End Module
