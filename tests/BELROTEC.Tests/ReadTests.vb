Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' The read jobs (GET /Api/...): each answers its procedure's rows for its query values; dealer reports,
''' authentication failures and procedure failures.
''' </summary>
Public Class ReadTests
    ''' <summary>
    ''' The SQL Server connection used to run each procedure directly; pooling is off, so each
    ''' ProcedureRows call opens a new connection.
    ''' </summary>
    Private Const Database As String = "Data Source=127.0.0.1,14330;Initial Catalog=DEMOCO;User ID=sa;Password=demo;Pooling=false"

    ''' <summary>
    ''' Path is relative to /Api/ and may carry a query string; Proc is the full procedure name;
    ''' Args holds parameter names and values alternately.
    ''' </summary>
    Private Class Route
        Public Path, Proc As String, Args As String()
    End Class

    ''' <summary>A route with its query, the procedure it runs and the procedure's parameters: name, value, name, value, ...</summary>
    Private Shared Function R(ByVal path As String, ByVal proc As String, ParamArray args() As String) As Route
        ' Adds the GARROLIN_SP_ prefix, so R("Get_ItemGroupDefault",
        ' "Get_Dropdown_ItemGroupDefault") runs GARROLIN_SP_Get_Dropdown_ItemGroupDefault; a route
        ' and its procedure need not share a name. Args needs an even count because ProcedureRows
        ' reads it in pairs.
        Return New Route With {.Path = path, .Proc = "GARROLIN_SP_" & proc, .Args = args}
    End Function

    ' dealer1 (customer C0001) calls every route; UserId and CardCode parameters are dealer1's.
    Private Shared ReadOnly Routes As Route() = {
        R("Get_Dropdown_Packaging", "Get_Dropdown_Packaging"),
        R("Get_Dropdown_Branches", "Get_Dropdown_Branches", "@UserId", "dealer1"),
        R("Get_Dropdown_CustomerSearch", "Get_Dropdown_CustomerSearch", "@Branch", ""),
        R("Get_Dropdown_Customer?Branch=1", "Get_Dropdown_Customer", "@Branch", "1"),
        R("Get_ItemGroupDefault", "Get_Dropdown_ItemGroupDefault"),
        R("Get_Dropdown_ItemGroup", "Get_Dropdown_ItemGroup"),
        R("Get_CustomerList?Branch=1&CustomerGroup=100&CustomerMobileNo=", "Get_CustomerList", "@Branch", "1", "@CustomerGroup", "100", "@CustomerMobileNo", ""),
        R("Get_Pending_OrderList_FENDABEX?FromDate=2026-11-01&ToDate=2026-11-30", "Pending_OrderList_FENDABEX", "@CardCode", "C0001", "@FromDate", "2026-11-01", "@Todate", "2026-11-30"),
        R("Get_Balance_Report_FENDABEX", "Balance_Report_FENDABEX", "@CardCode", "C0001"),
        R("Get_Sale_Report_FENDABEX?FromDate=2026-11-01&ToDate=2026-11-30", "Sale_Report_FENDABEX", "@CardCode", "C0001", "@FromDate", "2026-11-01", "@Todate", "2026-11-30"),
        R("Get_Invoicewise_Report_FENDABEX", "Invoicewise_Report_FENDABEX", "@CardCode", "C0001"),
        R("Get_ARInvocieDetails?Branch=1&CustomerId=C0001&FromDate=2026-11-01&ToDate=2026-11-30&InvoiceNo=1", "Get_ARInvocieDetails",
          "@Branch", "1", "@CustomerId", "C0001", "@FromDate", "2026-11-01", "@ToDate", "2026-11-30", "@InvNo", "1"),
        R("Get_CartAssignmentDetails?CustomerId=C0001&FromSODate=2026-11-01&ToSODate=2026-11-30", "Get_CartAssignmentDetails",
          "@CustomerId", "C0001", "@FromSODate", "2026-11-01", "@ToSODate", "2026-11-30"),
        R("Get_Dropdown_DocumentSeries", "Get_Dropdown_DocumentSeries"),
        R("Get_Dropdown_ContactPerson?CustomerId=C0001", "Get_Dropdown_ContactPerson", "@CardCode", "C0001"),
        R("Get_Dropdown_SalesExecutive", "Get_Dropdown_SalesExecutive"),
        R("Get_Dropdown_PaymentTerms", "Get_Dropdown_PaymentTerms"),
        R("Get_Dropdown_BillToAddress?CustomerId=C0001", "Get_Dropdown_BillToAddress", "@CardCode", "C0001"),
        R("Get_Dropdown_ShipToAddress?CustomerId=C0002", "Get_Dropdown_ShipToAddress", "@CardCode", "C0002"),
        R("Get_Dropdown_ShipType", "Get_Dropdown_ShipType"),
        R("Get_Dropdown_CustomerGroupDefault", "Get_Dropdown_CustomerGroupDefault"),
        R("Get_Dropdown_CustomerGroup", "Get_Dropdown_CustomerGroup"),
        R("Get_Dropdown_Scheme", "Get_Dropdown_Scheme"),
        R("Get_Dropdown_ItemList", "Get_Dropdown_ItemList"),
        R("Get_CartItemList?RefId=DEMO-SO&ItemGroup=101&ItemName=Paint", "Get_CartItemList", "@RefId", "DEMO-SO", "@ItemGroup", "101", "@UserId", "dealer1", "@ItemName", "Paint"),
        R("Get_CustomerLinkDetail?Branch=1&CustomerId=C0001&DocumentType=17", "Get_CustomerLinkDetail", "@Branch", "1", "@CardCode", "C0001", "@ObjectCode", "17"),
        R("Get_ActiveSessions", "Get_ActiveSessions"),
        R("Get_Dropdown_AttachmentType", "Get_Dropdown_AttachmentType"),
        R("Get_AttachmentList?DocEntry=1", "Get_AttachmentList", "@DocEntry", "1"),
        R("Get_Dropdown_TaxDetails", "Get_Dropdown_TaxDetails"),
        R("Get_CalculateTaxAmount?Quantity=10&Price=250&DiscountPercent=5&TaxCode=GST18", "Get_CalculateTaxAmount",
          "@Quantity", "10", "@Price", "250", "@DiscountPercent", "5", "@TaxCode", "GST18"),
        R("Get_Dropdown_Warehouse?Branch=2", "Get_Dropdown_Warehouse", "@Branch", "2"),
        R("Get_ListForSalesOrder?RefId=DEMO-SO&CustomerId=C0001&Branch=1", "Get_ListForSalesOrder", "@RefId", "DEMO-SO", "@CustomerId", "C0001", "@Branch", "1", "@UserId", "dealer1"),
        R("Get_ListForSalesOrder_RALLEVIO?RefId=DEMO-SO&CustomerId=C0001&Branch=1", "Get_ListForSalesOrder_RALLEVIO",
          "@RefId", "DEMO-SO", "@CustomerId", "C0001", "@Branch", "1", "@UserId", "dealer1"),
        R("Get_PriceListType", "Get_PriceListType"),
        R("Get_Dropdown_PriceList", "Get_Dropdown_PriceList"),
        R("Get_PriceList?PriceList=2", "Get_PriceList", "@PriceList", "2"),
        R("Get_PriceListForApproval", "Get_PriceListForApproval"),
        R("Get_ListForCreditMemo?RefId=DEMO-CM&CustomerId=C0001&ObjectCode=234000031&BaseDocEntry=1", "Get_ListForCreditMemo",
          "@RefId", "DEMO-CM", "@CustomerId", "C0001", "@ObjectCode", "234000031", "@BaseDocEntry", "1"),
        R("Get_Dropdown_AdvanceDownPayment?CustomerId=C0001", "Get_DropDown_AdvanceDownPayment", "@CustomerId", "C0001"),
        R("Get_ListForARInvoice?RefId=DEMO-INV&CustomerId=C0001", "Get_ListForARInvoice", "@RefId", "DEMO-INV", "@CustomerId", "C0001"),
        R("Get_ListForARDownPaymentInvoice?RefId=DEMO-DPI&CustomerId=C0001", "Get_ListForARDownPaymentInvoice", "@RefId", "DEMO-DPI", "@CustomerId", "C0001"),
        R("Get_Dropdown_TreyColor", "Get_Dropdown_TreyColor"),
        R("Get_Dropdown_TreyNo?TreyColorCode=RED", "Get_Dropdown_TreyNo", "@TreyColorCode", "RED"),
        R("Get_Dropdown_DeliveryTerm", "Get_Dropdown_DeliveryTerm"),
        R("Get_Dropdown_Transporter", "Get_Dropdown_Transporter"),
        R("Get_Dropdown_BPTransporter", "Get_Dropdown_BPTransporter"),
        R("Get_RoleMaster", "Get_RoleMaster"),
        R("Get_ShipToDetails?CustomerId=C0001", "Get_ShipToDetails", "@CardCode", "C0001"),
        R("Get_RoleWiseMenuAccess?RoleCode=DEALER", "Get_RoleWiseMenuAccess", "@RoleCode", "DEALER"),
        R("Get_Dropdown_MenuList?RoleCode=DEALER", "Get_Dropdown_MenuList", "@RoleCode", "DEALER"),
        R("Get_Dropdown_GSTType", "Get_Dropdown_GSTType"),
        R("Get_Dropdown_Country", "Get_Dropdown_Country"),
        R("Get_Dropdown_State?Country=IN", "Get_Dropdown_State", "@Country", "IN"),
        R("Get_UserMaster", "Get_UserMaster"),
        R("Get_Dropdown_Role", "Get_Dropdown_Role"),
        R("Get_Dropdown_BankAccountList?BankCode=HDFC", "Get_Dropdown_BankAccountList", "@BankCode", "HDFC"),
        R("Get_Dropdown_CompanyHouseBankList", "Get_Dropdown_CompanyHouseBankList"),
        R("Get_Dropdown_CustomerforPayment", "Get_Dropdown_CustomerforPayment", "@CardCode", "C0001"),
        R("Get_CompanyHouseBank?AccountNumber=000405001234", "Get_CompanyHouseBank", "@AccountNumber", "000405001234"),
        R("Get_BaseDocummentList?RefId=DEMO-CM&CustomerId=C0001&BaseType=13", "Get_BaseDocummentList", "@RefId", "DEMO-CM", "@CustomerId", "C0001", "@BaseType", "13"),
        R("Get_BatchNumber?ItemCode=FG0001", "Get_BatchNumber", "@ItemCode", "FG0001"),
        R("Get_BatchList?RefId=DEMO-SO&ItemCode=FG0001", "Get_BatchList", "@RefId", "DEMO-SO", "@ItemCode", "FG0001"),
        R("Get_BatchList_For_SO?ItemCode=FG0001", "Get_BatchList_For_SO", "@ItemCode", "FG0001"),
        R("Get_AR_InvoiceListFor_EInvoice?Branch=1&CustomerId=C0001&FromDate=2026-11-01&ToDate=2026-11-30", "Get_AR_InvoiceListFor_EInvoice",
          "@Branch", "1", "@CustomerId", "C0001", "@FromDate", "2026-11-01", "@ToDate", "2026-11-30"),
        R("Get_BaseDocumentDetails?CustomerId=C0001&ObjectCode=13", "Get_BaseDocumentDetails", "@TableName", "OINV", "@CustomerId", "C0001"),
        R("Get_BaseDocumentDetails?CustomerId=C0001&ObjectCode=234000031", "Get_BaseDocumentDetails", "@TableName", "ORRR", "@CustomerId", "C0001"),
        R("Get_BaseDocumentItemDetails?RefID=DEMO-CM&DocEntry=1&ObjectCode=13", "Get_BaseDocumentItemDetails", "@RefID", "DEMO-CM", "@TableName", "INV1", "@DocEntry", "1"),
        R("Get_BaseDocumentItemDetails?RefID=DEMO-CM&DocEntry=1&ObjectCode=234000031", "Get_BaseDocumentItemDetails", "@RefID", "DEMO-CM", "@TableName", "RRR1", "@DocEntry", "1"),
        R("Get_ListForStockConversion?RefID=DEMO-SC&Type=GoodIssue", "Get_ListForStockConversion", "@RefID", "DEMO-SC", "@CustomerId", "C0001", "@Type", "GoodIssue"),
        R("Get_CartItemListForStockConversion?RefId=DEMO-SC&ItemGroup=101&Type=GoodReceipt&ItemThickness=1MM", "Get_CartItemListForStockConversion",
          "@RefId", "DEMO-SC", "@ItemGroup", "101", "@Type", "GoodReceipt", "@ItemThickness", "1MM"),
        R("Get_ItemwiseStockBasedon_Warehouse?WarehouseCode=WH01&ItemCode=FG0003", "Get_ItemwiseStockBasedon_Warehouse", "@WarehouseCode", "WH01", "@ItemCode", "FG0003"),
        R("Get_Dropdown_ItemThickness", "Get_Dropdown_ItemThickness"),
        R("Get_CartAssignmentSODetails?RefID=DEMO-CA&SODocEntry=1&CustomerId=C0001&Area=Andheri", "Get_CartAssignmentSODetails",
          "@RefID", "DEMO-CA", "@SODocEntry", "1", "@CustomerId", "C0001", "@Area", "Andheri"),
        R("Get_Dropdown_Root", "Get_Dropdown_Root"),
        R("Get_Dropdown_Area", "Get_Dropdown_Area"),
        R("Get_Dropdown_SalesOrder", "Get_Dropdown_SalesOrder"),
        R("Get_SalesOrderListForQC", "Get_SalesOrderListForQC"),
        R("Get_SalesOrderItemListForQC?SODocEntry=1", "Get_SalesOrderItemListForQC", "@SODocKey", "1"),
        R("Get_DeliveryListForAR", "Get_DeliveryList"),
        R("Get_DeliveryItemListForAR?SODocEntry=1", "Get_DeliveryItemListForAR", "@SODocKey", "1"),
        R("Get_ARInvoiceForDispatch?Root=R1", "Get_ARInvoiceForDispatch", "@Root", "R1"),
        R("Get_ARInvoiceForPOD", "Get_ARInvoiceForPOD"),
        R("Get_Dropdown_VehcileNo?TrasportCode=T01", "Get_Dropdown_VehcileNo", "@TrasportCode", "T01"),
        R("GetSchemeDiscountPercentage_RALLEVIO?Scheme=DIWALI&Quantity=30&Price=250", "GetSchemeDiscountPercentage_RALLEVIO",
          "@Scheme", "DIWALI", "@Quantity", "30", "@Price", "250")}

    ''' <summary>The procedure's first result set, called directly on the SQL Server stand-in, as the site's JSON would give it.</summary>
    Private Shared Function ProcedureRows(ByVal route As Route) As JArray
        ' The adapter opens and closes the connection itself during Fill; the Using block disposes
        ' all three objects afterwards.
        Using con As New SqlConnection(Database), cmd As New SqlCommand(route.Proc, con), adapter As New SqlDataAdapter(cmd)
            cmd.CommandType = CommandType.StoredProcedure
            ' Args(i) is a parameter name and Args(i + 1) is its value. Every value is passed as a
            ' string, so ("@Quantity", "10") reaches the procedure as the text "10", and any
            ' conversion happens in SQL Server.
            For i As Integer = 0 To route.Args.Length - 1 Step 2
                cmd.Parameters.AddWithValue(route.Args(i), route.Args(i + 1))
            Next
            Dim ds As New DataSet
            adapter.Fill(ds)
            ' Json.NET writes a DataTable as an array of objects, one per row, keyed by column
            ' name. A procedure with no result set yields an empty DataTable and so an empty
            ' array; result sets after the first are ignored.
            Return JArray.Parse(JsonConvert.SerializeObject(If(ds.Tables.Count = 0, New DataTable, ds.Tables(0))))
        End Using
    End Function

    ' Both ObjectCodes of the base-document routes are in the table, and their procedure rows differ (OINV/INV1 vs
    ' ORRR/RRR1), so this also shows that 13 and 234000031 reach the right tables.
    <Fact>
    Public Sub EveryGetRouteAnswersItsProcedureRows()
        ' Query strings are cut off before counting, so routes that share a path, such as the two
        ' ObjectCodes of each base-document route, count once; 83 is the number of different
        ' endpoints the table must cover.
        Assert.Equal(83, Routes.Select(Function(x) x.Path.Split("?"c)(0)).Distinct().Count())
        ' Failures are gathered rather than asserted route by route, so one run reports every
        ' failing route, not just the first.
        Dim failures As New List(Of String)
        For Each route As Route In Routes
            Try
                Dim response As HttpResponseMessage = Send(HttpMethod.Get, "/Api/" & route.Path)
                Dim text As String = response.Content.ReadAsStringAsync().Result
                ' A non-200 answer is recorded with its body, and the comparison is skipped for
                ' that route.
                If response.StatusCode <> HttpStatusCode.OK Then
                    failures.Add($"{route.Path}: HTTP {CInt(response.StatusCode)} {text}")
                    Continue For
                End If
                Dim site As JArray = JArray.Parse(text), expected As JArray = ProcedureRows(route)
                ' An empty site answer counts as a failure even when the procedure also returns
                ' nothing, so each route needs seed rows that its arguments select; otherwise two
                ' empty arrays would match and show nothing.
                If site.Count = 0 Then
                    failures.Add($"{route.Path}: no rows")
                ElseIf Not JToken.DeepEquals(site, expected) Then
                    failures.Add($"{route.Path}: site {site.ToString(Formatting.None)} <> {route.Proc} {expected.ToString(Formatting.None)}")
                End If
            Catch ex As Exception
                ' A non-JSON body and a failing direct procedure call both land here, so one bad
                ' route does not stop the loop.
                failures.Add($"{route.Path}: {ex.GetType().Name}: {ex.Message}")
            End Try
        Next
        ' The message gives the failure count out of all routes and one line per failure.
        Assert.True(failures.Count = 0, $"{failures.Count} of {Routes.Length} calls failed:{vbLf}{String.Join(vbLf, failures)}")
    End Sub

    <Fact>
    Public Sub DealerReportAnswersOnlyTheCallersCardCode()
        For Each user As String In {"dealer1", "dealer2"}
            ' Each user's CardCode comes from the user master, and each password is the user code
            ' followed by "pw".
            Dim cardCode As String = Scalar("SELECT U_CARDCODE FROM [@GARROLIN_MD_USRMSTR] WHERE Code = @p0", user).ToString()
            ' The request carries no CardCode, so the filter on the rows can only come from the
            ' logged-in user.
            Dim rows As JArray = Table(Send(HttpMethod.Get, "/Api/Get_Balance_Report_FENDABEX", user:=user, password:=user & "pw"))
            ' NotEmpty is needed because Assert.All on an empty array passes without checking
            ' anything.
            Assert.NotEmpty(rows)
            Assert.All(rows, Sub(row) Assert.Equal(cardCode, row("CardCode").ToString()))
        Next
    End Sub

    <Fact>
    Public Sub GetWithoutOrWithWrongPasswordAnswersError()
        ' A missing password and a wrong one are both tried. The HTTP status stays 200 (OK), and
        ' the refusal shows only inside the answer table as the -2222 code.
        For Each password As String In {Nothing, "wrong"}
            Dim response As HttpResponseMessage = Send(HttpMethod.Get, "/Api/Get_Dropdown_Country", password:=password)
            Assert.Equal(HttpStatusCode.OK, response.StatusCode)
            Answer(Table(response), "-2222")
        Next
    End Sub

    ' The stand-in keeps procedures in the table __procedures of the database file; renamed, the call fails.
    ' Mono's SqlClient repeats the message on a second line, so only the first line is compared.
    <Fact>
    Public Sub FailingProcedureAnswersTheErrorTable()
        Const proc As String = "GARROLIN_SP_Get_Dropdown_Country"
        ' Appending _OFF makes the procedure name unknown to the call; Finally matches the renamed
        ' entry and sets the name back, so other tests still find the procedure.
        Query("UPDATE __procedures SET name = name || '_OFF' WHERE name = @p0", proc)
        Try
            Dim message As String = Answer(GetTable("/Api/Get_Dropdown_Country"), "-2222")
            ' The expected first line is SQL Server's wording for a procedure name it cannot find.
            Assert.Equal($"Could not find stored procedure '{proc}'.", message.Split(ControlChars.Lf)(0))
        Finally
            Query("UPDATE __procedures SET name = @p0 WHERE name = @p0 || '_OFF'", proc)
        End Try
    End Sub
End Class
