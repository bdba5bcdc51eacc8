Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' Write jobs that call one procedure each: carts, batches, sessions, roles, users, branch, dispatch and POD.
''' Each test uses its own RefId (or its own rows) and puts back shared rows it changes.
''' </summary>
Public Class CartTests

    ''' <summary>The rows a query gives, each as its values joined with "|".</summary>
    Private Shared Function Rows(sql As String, ParamArray args() As Object) As String()
        ' String.Join calls ToString on each value, and DBNull gives empty text. So a row
        ' ("FG0001", NULL, 3) becomes "FG0001||3".
        Return Query(sql, args).Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray)).ToArray()
    End Function

    ' Also shows that a write job's procedure receives the items' XML: every item arrives with its values.
    <Fact>
    Public Sub SaveCartItemThenRemoveCartItem()
        Const ref As String = "CART-SAVE"
        Dim items = {New With {.ItemCode = "FG0001", .Quantity = "3"}, New With {.ItemCode = "FG0002", .Quantity = "1.5"},
                     New With {.ItemCode = "FG0003", .Quantity = "7"}}
        ' The message counts the items posted: three items give "3 item(s)". Success answers are
        ' checked against "-0000" throughout.
        Assert.Equal("3 item(s) saved in the cart.", Answer(Post("/Api/Post_SaveCartItem", New With {.RefId = ref, .Items = items}), "-0000"))
        Dim sql As String = "SELECT ItemCode, Quantity FROM [@GARROLIN_TEMP_CART] WHERE RefId = @p0 ORDER BY ItemCode"
        ' Ordering by ItemCode makes the array comparison position-stable. The quantity "1.5"
        ' coming back as 1.5 shows that fractional values survive the items' XML.
        Assert.Equal({"FG0001|3", "FG0002|1.5", "FG0003|7"}, Rows(sql, ref))
        ' Saving an item again replaces its line.
        Answer(Post("/Api/Post_SaveCartItem", New With {.RefId = ref, .Items = {New With {.ItemCode = "FG0001", .Quantity = "5"}}}), "-0000")
        ' FG0001 now reads 5 rather than 3 + 5 = 8, and the other two lines are unchanged, so a
        ' resave replaces a line and never adds to it.
        Assert.Equal({"FG0001|5", "FG0002|1.5", "FG0003|7"}, Rows(sql, ref))

        Dim remove = New With {.RefId = ref, .Items = {New With {.ItemCode = "FG0001"}, New With {.ItemCode = "FG0003"}}}
        ' Removal matches on ItemCode alone. Two of the three codes are listed, so two lines go.
        Assert.Equal("2 item(s) removed from the cart.", Answer(Post("/Api/Post_RemoveCartItem", remove), "-0000"))
        Assert.Equal({"FG0002|1.5"}, Rows(sql, ref))
    End Sub

    <Fact>
    Public Sub BaseDocumentSaveCartItemThenBaseRemoveCartItem()
        Const ref As String = "CART-BASE"
        ' Line 0 of A/R invoice 1 (FG0001 x 10) and of return request 1 (FG0001 x 2); FG0002 is on neither.
        Dim items = {New With {.ItemCode = "FG0001", .BaseDocEntry = "1", .BaseLineId = 0, .BaseObjectCode = "13"},
                     New With {.ItemCode = "FG0001", .BaseDocEntry = "1", .BaseLineId = 0, .BaseObjectCode = "234000031"},
                     New With {.ItemCode = "FG0002", .BaseDocEntry = "1", .BaseLineId = 0, .BaseObjectCode = "13"}}
        Assert.Equal("2 base document line(s) saved in the cart.",
                     Answer(Post("/Api/Post_BaseDocumentSaveCartItem", New With {.RefId = ref, .Items = items}), "-0000"))
        Dim sql As String = "SELECT ItemCode, Quantity, BaseDocEntry, BaseLineId, BaseObjectCode FROM [@GARROLIN_TEMP_CART] WHERE RefId = @p0 ORDER BY Quantity"
        ' Ordered by Quantity, 2 sorts before 10, so the return-request line (object code
        ' 234000031) is first.
        Assert.Equal({"FG0001|2|1|0|234000031", "FG0001|10|1|0|13"}, Rows(sql, ref))

        Dim remove = New With {.RefId = ref, .Items = {New With {.ItemCode = "FG0001"}}}
        ' One ItemCode removes both base lines, whatever their object code. The count is 2 and the
        ' RefId is left empty.
        Assert.Equal("2 base document line(s) removed from the cart.", Answer(Post("/Api/Post_BaseRemoveCartItem", remove), "-0000"))
        Assert.Empty(Rows(sql, ref))
    End Sub

    <Fact>
    Public Sub RemoveActiveSession()
        ' Any request signs its user in, which keeps a session.
        For Each user As String In {"admin", "approver"}
            ' The empty Items list makes the post itself do nothing. Only the sign-in, and so the
            ' session, matters.
            PostAs(user, user & "pw", "/Api/Post_RemoveCartItem", New With {.RefId = "SESSION", .Items = New Object() {}})
        Next
        Dim body = New With {.RefId = "SESSION", .Detail = {New With {.UserId = "admin"}, New With {.UserId = "approver"}}}
        Assert.Equal("2 session(s) removed.", Answer(Post("/Api/Post_RemoveActiveSession", body), "-0000"))
        ' dealer1 is not in Detail, so its session must remain. The test expects such a session to
        ' exist already, while admin and approver are gone.
        Assert.Equal({"dealer1"}, Rows("SELECT UserId FROM [@GARROLIN_TEMP_SESSION] WHERE UserId IN ('admin', 'approver', 'dealer1')"))
    End Sub

    <Fact>
    Public Sub SaveBatchDetailsThenRemoveBatchItem()
        Const ref As String = "BATCH"
        Dim items = {New With {.DocEntry = "1", .LineNum = "0", .ItemCode = "FG0001", .BatchNo = "B-W-001", .Quantity = "6"},
                     New With {.DocEntry = "1", .LineNum = "0", .ItemCode = "FG0001", .BatchNo = "B-W-002", .Quantity = "4"},
                     New With {.DocEntry = "1", .LineNum = "1", .ItemCode = "FG0003", .BatchNo = "B-P-001", .Quantity = "2"}}
        Assert.Equal("3 batch line(s) saved.", Answer(Post("/Api/Post_SaveBatch_Details", New With {.RefId = ref, .Items = items}), "-0000"))
        Dim sql As String = "SELECT DocEntry, LineNum, ItemCode, BatchNo, Quantity FROM [@GARROLIN_TEMP_BATCH] WHERE RefId = @p0 ORDER BY BatchNo"
        ' BatchNo sorts "B-P-001" before "B-W-...", so the FG0003 line (LineNum 1) comes first.
        Assert.Equal({"1|1|FG0003|B-P-001|2", "1|0|FG0001|B-W-001|6", "1|0|FG0001|B-W-002|4"}, Rows(sql, ref))

        Dim remove = New With {.RefId = ref, .Items = {New With {.ItemCode = "FG0001"}}}
        ' Both FG0001 batch lines are removed, giving a count of 2. The FG0003 line is not listed
        ' and stays.
        Assert.Equal("2 batch line(s) removed.", Answer(Post("/Api/Post_RemoveBatchItem", remove), "-0000"))
        Assert.Equal({"1|1|FG0003|B-P-001|2"}, Rows(sql, ref))
    End Sub

    <Fact>
    Public Sub DeleteRoleDetails()
        ' A role of its own with three menus, made as the portal does.
        Answer(Post("/Api/Post_SaveRoleMaster", New With {.Items = {New With {.RoleCode = "CARTROLE", .RoleName = "Cart tests"}}}), "-0000")
        Dim menus = {New With {.MenuCode = "SO", .MenuName = "Sales Order", .Access = "F"}, New With {.MenuCode = "PL", .MenuName = "Price List", .Access = "R"},
                     New With {.MenuCode = "INV", .MenuName = "A/R Invoice", .Access = "R"}}
        Answer(Post("/Api/Post_SaveRoleDetails", New With {.RoleCode = "CARTROLE", .Items = menus}), "-0000")

        Dim body = New With {.RoleCode = "CARTROLE", .Items = {New With {.MenuCode = "PL"}, New With {.MenuCode = "INV"}}}
        ' The message joins the removed menu codes with ";".
        Assert.Equal("Menu PL;INV removed from role CARTROLE.", Answer(Post("/Api/Post_DeleteRoleDetails", body), "-0000"))
        ' Only SO is left of the three menus saved above.
        Assert.Equal({"SO"}, Rows("SELECT U_FORMCODE FROM [@GARROLIN_MR_ROLEDTLS] WHERE Code = 'CARTROLE'"))
    End Sub

    <Fact>
    Public Sub UpdateUserMaster()
        Dim sql As String = "SELECT U_ROLE, U_PASSWORD FROM [@GARROLIN_MD_USRMSTR] WHERE Code = 'dealer2'"
        Dim change = New With {.RefId = "USERS", .Items = {New With {.UserCode = "dealer2", .Role = "ADMIN", .ChangePassword = "dealer2new"}}}
        Assert.Equal("1 user(s) updated.", Answer(Post("/Api/Post_UdpateUserMaster", change), "-0000"))
        ' The role and password read back exactly as posted, so the change is stored as given.
        Assert.Equal({"ADMIN|dealer2new"}, Rows(sql))
        ' The new password signs dealer2 in; it puts its role and password back.
        Dim back = New With {.RefId = "USERS", .Items = {New With {.UserCode = "dealer2", .Role = "DEALER", .ChangePassword = "dealer2pw"}}}
        ' This call signs in with dealer2new because dealer2pw no longer works. Restoring
        ' dealer2pw and DEALER matters because DefaultBranchThatDoesNotExistIsRefused signs in as
        ' dealer2 with dealer2pw.
        Answer(PostAs("dealer2", "dealer2new", "/Api/Post_UdpateUserMaster", back), "-0000")
        Assert.Equal({"DEALER|dealer2pw"}, Rows(sql))
    End Sub

    <Fact>
    Public Sub UpdateDefaultBranch()
        ' The caller's own branch changes (admin works in branches 1 and 2); then it is put back.
        Dim sql As String = "SELECT U_BRANCH FROM [@GARROLIN_MD_USRMSTR] WHERE Code = 'admin'"
        ' The loop switches to "2" and then back to "1", so it ends on the branch admin is taken
        ' to have had before the test.
        For Each branch As String In {"2", "1"}
            Assert.Equal("Default branch updated.", Answer(PostAs("admin", "adminpw", "/Api/Post_UpdateDefaultBranch", New With {.UserCode = "admin", .Branch = branch}), "-0000"))
            Assert.Equal({branch}, Rows(sql))
        Next
    End Sub

    <Fact>
    Public Sub SaveThenRemoveCartItemListForStockConversion()
        Const ref As String = "STOCKCONV"
        Dim items = {New With {.ItemCode = "FG0001", .Type = "GoodReceipt"}, New With {.ItemCode = "FG0002", .Type = "GoodIssue"},
                     New With {.ItemCode = "FG0003", .Type = "GoodIssue"}}
        ' Each item is counted once whatever its Type: three items give 3.
        Assert.Equal("3 item(s) saved for stock conversion.",
                     Answer(Post("/Api/Post_SaveCartItemListForStockConversion", New With {.RefId = ref, .Items = items}), "-0000"))
        Dim sql As String = "SELECT ItemCode, Type FROM [@GARROLIN_TEMP_STOCKCONV] WHERE RefId = @p0 ORDER BY ItemCode"
        Assert.Equal({"FG0001|GoodReceipt", "FG0002|GoodIssue", "FG0003|GoodIssue"}, Rows(sql, ref))

        ' Only items of the Type given go: FG0001 is to be received, so it stays.
        Dim remove = New With {.RefId = ref, .Type = "GoodIssue", .Items = {New With {.ItemCode = "FG0002"}, New With {.ItemCode = "FG0001"}}}
        ' FG0002 matches both the code and the Type, so the count is 1. FG0001 is listed but is a
        ' GoodReceipt, and FG0003 is a GoodIssue but is not listed.
        Assert.Equal("1 item(s) removed from stock conversion.", Answer(Post("/Api/Post_RemoveCartItemListForStockConversion", remove), "-0000"))
        Assert.Equal({"FG0001|GoodReceipt", "FG0003|GoodIssue"}, Rows(sql, ref))
    End Sub

    <Fact>
    Public Sub UpdateDispatchThenPOD()
        ' A/R invoice 1 is dispatched; 999 is no invoice and is left out.
        Dim items = {New With {.DocKey = "1", .SODocEntry = "1", .ScheduleTime = "10:00", .PickupTime = "11:30", .Transport = "By Road",
                               .VehicleNo = "MH01AB1234", .Rider = "Vijay", .Contact = "9820000100"},
                     New With {.DocKey = "999", .SODocEntry = "1", .ScheduleTime = "", .PickupTime = "", .Transport = "", .VehicleNo = "", .Rider = "", .Contact = ""}}
        ' The count is 1 because the DocKey 999 line is skipped whole. Its empty fields never
        ' reach the table, and the IN (1, 999) query below shows no row for it.
        Assert.Equal("1 invoice(s) dispatched.", Answer(Post("/Api/Post_UdpateDispatch", New With {.RefId = "DISPATCH", .Items = items}), "-0000"))
        Dim sql As String = "SELECT DocKey, SODocEntry, ScheduleTime, PickupTime, Transport, VehicleNo, Rider, Contact, PODDate, PODTime, PODRemark FROM [@GARROLIN_DISPATCH] WHERE DocKey IN (1, 999)"
        ' PODDate, PODTime and PODRemark are still NULL before the POD post. Rows turns them into
        ' empty text, which gives the trailing "|||".
        Assert.Equal({"1|1|10:00|11:30|By Road|MH01AB1234|Vijay|9820000100|||"}, Rows(sql))

        Dim pod = New With {.RefId = "DISPATCH", .Items = {New With {.DocKey = "1", .PODDate = "20261110", .PODTime = "16:45", .PODRemark = "Received in full"}}}
        Assert.Equal("POD Updated Successfully.", Answer(Post("/Api/Post_UdpatePOD", pod), "-0000"))
        ' The POD post fills only the three POD columns. Every dispatch field set earlier reads
        ' back unchanged.
        Assert.Equal({"1|1|10:00|11:30|By Road|MH01AB1234|Vijay|9820000100|20261110|16:45|Received in full"}, Rows(sql))
    End Sub

    ' Rules and error paths.

    <Fact>
    Public Sub WrongPasswordIsRefusedAndStoresNothing()
        Dim body = New With {.RefId = "CART-REFUSED", .Items = {New With {.ItemCode = "FG0001", .Quantity = "1"}}}
        ' A refused request is checked against "-2222" instead of "-0000". The wrong password is
        ' refused before anything is written.
        Dim message As String = Answer(PostAs("dealer1", "wrong", "/Api/Post_SaveCartItem", body), "-2222")
        Assert.Equal("Invalid UserId or Password.", message)
        ' Counting rows for the RefId proves the cart procedure stored nothing for the refused
        ' request.
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM [@GARROLIN_TEMP_CART] WHERE RefId = 'CART-REFUSED'"))
    End Sub

    <Fact>
    Public Sub DefaultBranchThatDoesNotExistIsRefused()
        Dim rows As JArray = PostAs("dealer2", "dealer2pw", "/Api/Post_UpdateDefaultBranch", New With {.UserCode = "dealer2", .Branch = "99"})
        Assert.Equal("Branch 99 not found.", Answer(rows, "-2222"))
        ' Branch 2 is dealer2's branch before the call, and it is unchanged, so a refusal writes
        ' nothing.
        Assert.Equal(2L, Scalar("SELECT U_BRANCH FROM [@GARROLIN_MD_USRMSTR] WHERE Code = 'dealer2'"))
    End Sub

    <Fact>
    Public Sub DeleteRoleDetailsOfAMenuTheRoleDoesNotHave()
        Dim sql As String = "SELECT U_FORMCODE FROM [@GARROLIN_MR_ROLEDTLS] WHERE Code = 'DEALER' ORDER BY U_FORMCODE"
        ' Taking a snapshot first keeps the test independent of which menus the DEALER role holds.
        Dim before As String() = Rows(sql)
        Dim body = New With {.RoleCode = "DEALER", .Items = {New With {.MenuCode = "PL"}}}
        ' PL is taken as a menu the DEALER role lacks, so the whole delete is refused with
        ' "-2222".
        Assert.Equal("Role DEALER has no menu PL.", Answer(Post("/Api/Post_DeleteRoleDetails", body), "-2222"))
        ' Comparing with the snapshot shows the refusal removed none of the role's menus.
        Assert.Equal(before, Rows(sql))
    End Sub
End Class
