Imports System.Net.Http
Imports Xunit

Public Class HomeTests
    <Fact>
    Public Sub HomePageShowsTitle()
        ' Both the root and /Home/Index are requested without credentials; each must succeed and
        ' serve a page titled Home Page.
        For Each path As String In {"/", "/Home/Index"}
            Dim response As HttpResponseMessage = Send(HttpMethod.Get, path, user:=Nothing, password:=Nothing, entity:=Nothing)
            Assert.True(response.IsSuccessStatusCode, path)
            Assert.Contains("<title>Home Page</title>", response.Content.ReadAsStringAsync().Result)
        Next
    End Sub
End Class
