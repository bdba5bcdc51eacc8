Imports System.Web.Http

Public Module WebApiConfig
    Public Sub Register(ByVal config As HttpConfiguration)
        ' The controllers declare their routes as attributes.
        config.MapHttpAttributeRoutes()
    End Sub
End Module
