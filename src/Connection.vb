Imports System.Configuration

Module Connection

    ''' <summary>
    ''' Connects a new DI API company to the database named by Entity with the SAP settings of Web.config.
    ''' </summary>
    Public Sub ConnectSAP(ByRef Company As SAPbobsCOM.Company, ByVal Entity As String)
        Dim settings = ConfigurationManager.AppSettings
        Company = New SAPbobsCOM.Company
        Company.Server = settings("SAPServer")
        Company.DbServerType = [Enum].Parse(GetType(SAPbobsCOM.BoDataServerTypes), settings("SAPDbServerType"))
        Company.DbUserName = settings("SAPDbUserName")
        Company.DbPassword = settings("SAPDbPassword")
        Company.UserName = settings("SAPUserName")
        Company.Password = settings("SAPPassword")
        Company.CompanyDB = Entity
        If Company.Connect() <> 0 Then
            Throw New Exception(Company.GetLastErrorDescription())
        End If
    End Sub

End Module
