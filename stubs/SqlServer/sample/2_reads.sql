-- Sample company database DEMOCO: the procedures the read jobs (GET /Api/...) call, and the small lists they need
-- that 1_company.sql does not have. Empty text parameters mean "any" where a filter is optional. A document's
-- DocStatus may be NULL (tables made with CREATE TABLE ... AS have no default), which counts as open.

-- Lists the portal keeps itself: packaging, schemes with quantity slabs, trays, delivery terms, transporters and
-- their vehicles, attachment types, GST types, banks and the company's house bank accounts, roots, areas, price
-- list types.
CREATE TABLE [@GARROLIN_PACKAGING] (Code TEXT PRIMARY KEY, Name TEXT, Quantity REAL);
INSERT INTO [@GARROLIN_PACKAGING] VALUES ('BOX12', 'Box of 12', 12), ('BOX6', 'Box of 6', 6), ('LOOSE', 'Loose', 1);
CREATE TABLE [@GARROLIN_SCHEME] (Code TEXT PRIMARY KEY, Name TEXT, Active TEXT);
INSERT INTO [@GARROLIN_SCHEME] VALUES ('DIWALI', 'Diwali Offer', 'Y'), ('MONSOON', 'Monsoon Offer', 'Y'), ('SUMMER25', 'Summer 2025', 'N');
-- A slab's discount applies from its quantity up to the next slab's.
CREATE TABLE [@GARROLIN_SCHEMESLAB] (Code TEXT, FromQty REAL, DiscPrcnt REAL);
INSERT INTO [@GARROLIN_SCHEMESLAB] VALUES ('DIWALI', 10, 2), ('DIWALI', 25, 5), ('DIWALI', 50, 8), ('MONSOON', 20, 3), ('SUMMER25', 1, 10);
CREATE TABLE [@GARROLIN_TREYCOLOR] (Code TEXT PRIMARY KEY, Name TEXT);
INSERT INTO [@GARROLIN_TREYCOLOR] VALUES ('BLU', 'Blue'), ('GRN', 'Green'), ('RED', 'Red');
CREATE TABLE [@GARROLIN_TREYNO] (Code TEXT PRIMARY KEY, ColorCode TEXT);
INSERT INTO [@GARROLIN_TREYNO] VALUES ('B-01', 'BLU'), ('R-01', 'RED'), ('R-02', 'RED'), ('G-01', 'GRN');
CREATE TABLE [@GARROLIN_DELIVERYTERM] (Code TEXT PRIMARY KEY, Name TEXT);
INSERT INTO [@GARROLIN_DELIVERYTERM] VALUES ('DOOR', 'Door Delivery'), ('EXW', 'Ex Works'), ('FOR', 'Free on Road');
-- Type B: a business partner's transport company; O: the company's own fleet.
CREATE TABLE [@GARROLIN_TRANSPORTER] (Code TEXT PRIMARY KEY, Name TEXT, Type TEXT, Phone TEXT);
INSERT INTO [@GARROLIN_TRANSPORTER] VALUES ('T01', 'Sai Logistics', 'B', '9820011111'), ('T02', 'Own Fleet', 'O', '9820022222'),
 ('T03', 'Deccan Roadways', 'B', '9820033333');
CREATE TABLE [@GARROLIN_VEHICLE] (VehicleNo TEXT PRIMARY KEY, TransCode TEXT, VehicleType TEXT);
INSERT INTO [@GARROLIN_VEHICLE] VALUES ('MH02AB1234', 'T01', 'Truck'), ('MH02CD5678', 'T01', 'Tempo'), ('MH01GH3456', 'T02', 'Van'),
 ('MH12EF9012', 'T03', 'Truck');
CREATE TABLE [@GARROLIN_ATCHTYPE] (Code TEXT PRIMARY KEY, Name TEXT);
INSERT INTO [@GARROLIN_ATCHTYPE] VALUES ('CHQ', 'Cheque Copy'), ('OTH', 'Other'), ('PO', 'Purchase Order');
CREATE TABLE [@GARROLIN_GSTTYPE] (Code INTEGER PRIMARY KEY, Name TEXT);
INSERT INTO [@GARROLIN_GSTTYPE] VALUES (1, 'Regular'), (2, 'Composition'), (3, 'Unregistered'), (4, 'SEZ');
CREATE TABLE [@GARROLIN_BANK] (BankCode TEXT PRIMARY KEY, BankName TEXT);
INSERT INTO [@GARROLIN_BANK] VALUES ('HDFC', 'HDFC Bank'), ('ICICI', 'ICICI Bank'), ('SBI', 'State Bank of India');
CREATE TABLE [@GARROLIN_HOUSEBANK] (Account TEXT PRIMARY KEY, BankCode TEXT, Branch TEXT, IFSC TEXT, GLAccount TEXT);
INSERT INTO [@GARROLIN_HOUSEBANK] VALUES ('50200012345678', 'HDFC', 'Andheri West', 'HDFC0000123', '_SYS00000000101'),
 ('50200087654321', 'HDFC', 'Kothrud', 'HDFC0000456', '_SYS00000000102'), ('000405001234', 'ICICI', 'Dadar', 'ICIC0000004', '_SYS00000000103');
CREATE TABLE [@GARROLIN_ROOT] (Code TEXT PRIMARY KEY, Name TEXT);
INSERT INTO [@GARROLIN_ROOT] VALUES ('R1', 'Mumbai West'), ('R2', 'Pune City'), ('R3', 'Nashik Highway');
CREATE TABLE [@GARROLIN_AREA] (Code TEXT PRIMARY KEY, Name TEXT, RootCode TEXT);
INSERT INTO [@GARROLIN_AREA] VALUES ('Andheri', 'Andheri', 'R1'), ('Dadar', 'Dadar', 'R1'), ('Kothrud', 'Kothrud', 'R2');
CREATE TABLE [@GARROLIN_PRICELISTTYPE] (Code TEXT PRIMARY KEY, Name TEXT);
INSERT INTO [@GARROLIN_PRICELISTTYPE] VALUES ('NEW', 'New Price'), ('REV', 'Price Revision');

-- Sample rows the reads need in tables of 1_company.sql: demo carts (RefIds DEMO-...), a picked batch, a stock
-- conversion cart, one attachment entry with two files and one price change waiting for approval.
INSERT INTO [@GARROLIN_TEMP_CART] (RefId, ItemCode, Quantity, BaseDocEntry, BaseLineId, BaseObjectCode) VALUES
 ('DEMO-SO', 'FG0001', 5, NULL, NULL, NULL), ('DEMO-SO', 'FG0003', 2, NULL, NULL, NULL),
 ('DEMO-INV', 'FG0002', 3, NULL, NULL, NULL), ('DEMO-DPI', 'ADV0000001', 1, NULL, NULL, NULL),
 ('DEMO-CM', 'FG0001', 10, 1, 0, '13'), ('DEMO-CM', 'FG0001', 2, 1, 0, '234000031');
INSERT INTO [@GARROLIN_TEMP_BATCH] (RefId, DocEntry, LineNum, ItemCode, BatchNo, Quantity) VALUES ('DEMO-SO', '', '', 'FG0001', 'B-W-001', 5);
INSERT INTO [@GARROLIN_TEMP_STOCKCONV] (RefId, ItemCode, Type) VALUES ('DEMO-SC', 'FG0001', 'GoodIssue'), ('DEMO-SC', 'FG0002', 'GoodReceipt');
INSERT INTO ATC1 (AbsEntry, Line, srcPath, FileName, FileExt, FreeText, Override, U_ATCHTYPE) VALUES
 (1, 1, '/attachments', 'po-778', 'pdf', 'Customer purchase order', 'N', 'PO'), (1, 2, '/attachments', 'cheque-0412', 'jpg', 'Advance cheque', 'N', 'CHQ');
UPDATE ITM1 SET U_NEWPRICE = 880, U_EFFDATE = '2026-12-01', U_REMARK = 'Raw material cost', U_APPROVAL = 'P' WHERE ItemCode = 'FG0003' AND PriceList = 2;
GO

-- Packaging types with the pieces per pack.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_Packaging AS
SELECT Code, Name, Quantity FROM [@GARROLIN_PACKAGING] ORDER BY Code;
GO

-- The enabled branches the user may work in.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_Branches @UserId NVARCHAR(50) AS
SELECT B.BPLId AS Code, B.BPLName AS Name
FROM [@GARROLIN_MR_USRBRNCH] U INNER JOIN OBPL B ON B.BPLId = U.U_BPLID
WHERE U.Code = @UserId AND B.Disabled = 'N' ORDER BY U.LineId;
GO

-- Customers of the branch (all branches when empty).
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_CustomerSearch @Branch NVARCHAR(10) AS
SELECT CardCode, CardName, Cellular AS MobileNo, BPLId AS Branch FROM OCRD
WHERE CardType = 'C' AND (@Branch = '' OR BPLId = @Branch) ORDER BY CardCode;
GO

-- Customers of the branch.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_Customer @Branch NVARCHAR(10) AS
SELECT CardCode, CardName, Cellular AS MobileNo, BPLId AS Branch FROM OCRD
WHERE CardType = 'C' AND (@Branch = '' OR BPLId = @Branch) ORDER BY CardCode;
GO

-- The item group a new item list starts with: the first one.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_ItemGroupDefault AS
SELECT ItmsGrpCod AS Code, ItmsGrpNam AS Name FROM OITB ORDER BY ItmsGrpCod LIMIT 1;
GO

-- Item groups.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_ItemGroup AS
SELECT ItmsGrpCod AS Code, ItmsGrpNam AS Name FROM OITB ORDER BY ItmsGrpCod;
GO

-- Customers by branch, customer group and (part of the) mobile number; empty filters match all.
CREATE PROCEDURE GARROLIN_SP_Get_CustomerList @Branch NVARCHAR(10), @CustomerGroup NVARCHAR(10), @CustomerMobileNo NVARCHAR(20) AS
SELECT C.CardCode, C.CardName, G.GroupName AS CustomerGroup, B.BPLName AS BranchName, C.Cellular AS MobileNo, S.SlpName AS SalesExecutive,
 C.CreditLine
FROM OCRD C INNER JOIN OCRG G ON G.GroupCode = C.GroupCode LEFT JOIN OBPL B ON B.BPLId = C.BPLId LEFT JOIN OSLP S ON S.SlpCode = C.SlpCode
WHERE C.CardType = 'C' AND (@Branch = '' OR C.BPLId = @Branch) AND (@CustomerGroup = '' OR C.GroupCode = @CustomerGroup)
 AND (@CustomerMobileNo = '' OR C.Cellular LIKE '%' || @CustomerMobileNo || '%')
ORDER BY C.CardCode;
GO

-- The dealer's open sales order lines dated in the range, with the quantity delivered and still pending.
CREATE PROCEDURE GARROLIN_SP_Pending_OrderList_FENDABEX @CardCode NVARCHAR(50), @FromDate NVARCHAR(10), @Todate NVARCHAR(10) AS
SELECT O.DocEntry, O.DocNum, O.DocDate, O.DocDueDate, L.LineNum, L.ItemCode, I.ItemName, L.Quantity AS OrderedQty,
 IFNULL(D.Qty, 0) AS DeliveredQty, L.Quantity - IFNULL(D.Qty, 0) AS PendingQty, L.Price, L.LineTotal
FROM ORDR O INNER JOIN RDR1 L ON L.DocEntry = O.DocEntry INNER JOIN OITM I ON I.ItemCode = L.ItemCode
 LEFT JOIN (SELECT BaseEntry, BaseLine, SUM(Quantity) AS Qty FROM DLN1 WHERE BaseType = 17 GROUP BY BaseEntry, BaseLine) D
  ON D.BaseEntry = L.DocEntry AND D.BaseLine = L.LineNum
WHERE O.CardCode = @CardCode AND IFNULL(O.DocStatus, 'O') = 'O' AND O.DocDate BETWEEN @FromDate AND @Todate
ORDER BY O.DocEntry, L.LineNum;
GO

-- The dealer's account: credit limit, invoiced, credited and paid amounts, balance and credit still available.
CREATE PROCEDURE GARROLIN_SP_Balance_Report_FENDABEX @CardCode NVARCHAR(50) AS
SELECT CardCode, CardName, CreditLine, Invoiced, Credited, Paid, Invoiced - Credited - Paid AS Balance,
 CreditLine - (Invoiced - Credited - Paid) AS Available
FROM (SELECT C.CardCode, C.CardName, C.CreditLine,
  IFNULL((SELECT SUM(DocTotal) FROM OINV WHERE CardCode = C.CardCode), 0) AS Invoiced,
  IFNULL((SELECT SUM(DocTotal) FROM ORIN WHERE CardCode = C.CardCode), 0) AS Credited,
  IFNULL((SELECT SUM(CashSum) FROM ORCT WHERE CardCode = C.CardCode), 0) AS Paid
 FROM OCRD C WHERE C.CardCode = @CardCode);
GO

-- The dealer's invoiced lines dated in the range.
CREATE PROCEDURE GARROLIN_SP_Sale_Report_FENDABEX @CardCode NVARCHAR(50), @FromDate NVARCHAR(10), @Todate NVARCHAR(10) AS
SELECT O.DocEntry, O.DocNum, O.DocDate, L.ItemCode, I.ItemName, L.Quantity, L.Price, L.LineTotal, L.VatSum AS TaxAmount,
 L.LineTotal + IFNULL(L.VatSum, 0) AS TotalAmount
FROM OINV O INNER JOIN INV1 L ON L.DocEntry = O.DocEntry INNER JOIN OITM I ON I.ItemCode = L.ItemCode
WHERE O.CardCode = @CardCode AND O.DocDate BETWEEN @FromDate AND @Todate
ORDER BY O.DocDate, O.DocEntry, L.LineNum;
GO

-- The dealer's invoices with the amount paid and still due.
CREATE PROCEDURE GARROLIN_SP_Invoicewise_Report_FENDABEX @CardCode NVARCHAR(50) AS
SELECT O.DocEntry, O.DocNum, O.DocDate, O.DocDueDate, O.NumAtCard, O.DocTotal, IFNULL(P.Paid, 0) AS PaidAmount,
 O.DocTotal - IFNULL(P.Paid, 0) AS DueAmount
FROM OINV O LEFT JOIN (SELECT DocEntry, SUM(SumApplied) AS Paid FROM RCT2 WHERE InvType = 13 GROUP BY DocEntry) P ON P.DocEntry = O.DocEntry
WHERE O.CardCode = @CardCode ORDER BY O.DocDate, O.DocEntry;
GO

-- A/R invoices by branch, customer, date range and invoice number; empty filters match all.
CREATE PROCEDURE GARROLIN_SP_Get_ARInvocieDetails @Branch NVARCHAR(10), @CustomerId NVARCHAR(50), @FromDate NVARCHAR(10), @ToDate NVARCHAR(10), @InvNo NVARCHAR(20) AS
SELECT O.DocEntry, O.DocNum, O.DocDate, O.DocDueDate, O.CardCode, C.CardName, B.BPLName AS BranchName, O.NumAtCard, O.DocTotal, O.DocStatus
FROM OINV O INNER JOIN OCRD C ON C.CardCode = O.CardCode LEFT JOIN OBPL B ON B.BPLId = O.BPLId
WHERE (@Branch = '' OR O.BPLId = @Branch) AND (@CustomerId = '' OR O.CardCode = @CustomerId)
 AND (@FromDate = '' OR O.DocDate >= @FromDate) AND (@ToDate = '' OR O.DocDate <= @ToDate) AND (@InvNo = '' OR O.DocNum = @InvNo)
ORDER BY O.DocDate, O.DocEntry;
GO

-- Sales orders dated in the range (of the customer, all when empty) with the tray they are assigned to, if any.
CREATE PROCEDURE GARROLIN_SP_Get_CartAssignmentDetails @CustomerId NVARCHAR(50), @FromSODate NVARCHAR(10), @ToSODate NVARCHAR(10) AS
SELECT O.DocEntry AS SODocEntry, O.DocNum AS SONo, O.DocDate AS SODate, O.CardCode, C.CardName, C.U_AREA AS Area, O.U_STATUS AS Status,
 A.U_TREYCOL AS TreyColor, A.U_TREYNO AS TreyNo
FROM ORDR O INNER JOIN OCRD C ON C.CardCode = O.CardCode LEFT JOIN [@GARROLIN_DR_CARTASGD] A ON A.U_SODocEntry = O.DocEntry
WHERE (@CustomerId = '' OR O.CardCode = @CustomerId) AND O.DocDate BETWEEN @FromSODate AND @ToSODate
ORDER BY O.DocDate, O.DocEntry;
GO

-- Sales order numbering series, with their branch.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_DocumentSeries AS
SELECT Series AS Code, SeriesName AS Name, BPLId AS Branch FROM NNM1 WHERE ObjectCode = '17' AND Locked = 'N' ORDER BY Series;
GO

-- Contact persons of the customer.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_ContactPerson @CardCode NVARCHAR(50) AS
SELECT CntctCode AS Code, Name FROM OCPR WHERE CardCode = @CardCode ORDER BY CntctCode;
GO

-- Sales executives.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_SalesExecutive AS
SELECT SlpCode AS Code, SlpName AS Name FROM OSLP ORDER BY SlpCode;
GO

-- Payment terms.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_PaymentTerms AS
SELECT GroupNum AS Code, PymntGroup AS Name FROM OCTG ORDER BY GroupNum;
GO

-- Bill-to addresses of the customer.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_BillToAddress @CardCode NVARCHAR(50) AS
SELECT Address AS Code, Street || ', ' || City || ' ' || ZipCode AS Name FROM CRD1 WHERE CardCode = @CardCode AND AdresType = 'B' ORDER BY LineNum;
GO

-- Ship-to addresses of the customer.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_ShipToAddress @CardCode NVARCHAR(50) AS
SELECT Address AS Code, Street || ', ' || City || ' ' || ZipCode AS Name FROM CRD1 WHERE CardCode = @CardCode AND AdresType = 'S' ORDER BY LineNum;
GO

-- Shipping types.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_ShipType AS
SELECT TrnspCode AS Code, TrnspName AS Name FROM OSHP ORDER BY TrnspCode;
GO

-- The customer group a new customer list starts with: the first one.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_CustomerGroupDefault AS
SELECT GroupCode AS Code, GroupName AS Name FROM OCRG WHERE GroupType = 'C' ORDER BY GroupCode LIMIT 1;
GO

-- Customer groups.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_CustomerGroup AS
SELECT GroupCode AS Code, GroupName AS Name FROM OCRG WHERE GroupType = 'C' ORDER BY GroupCode;
GO

-- Active discount schemes.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_Scheme AS
SELECT Code, Name FROM [@GARROLIN_SCHEME] WHERE Active = 'Y' ORDER BY Code;
GO

-- Items with their group and unit.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_ItemList AS
SELECT I.ItemCode, I.ItemName, G.ItmsGrpNam AS ItemGroup, I.InvntryUom AS UoM
FROM OITM I INNER JOIN OITB G ON G.ItmsGrpCod = I.ItmsGrpCod ORDER BY I.ItemCode;
GO

-- Items to pick for a cart, by group and (part of the) name, with stock and the quantity already in the cart
-- (cart rows without a user belong to whoever holds the RefId).
CREATE PROCEDURE GARROLIN_SP_Get_CartItemList @RefId NVARCHAR(50), @ItemGroup NVARCHAR(10), @UserId NVARCHAR(50), @ItemName NVARCHAR(100) AS
SELECT I.ItemCode, I.ItemName, G.ItmsGrpNam AS ItemGroup, I.InvntryUom AS UoM, I.U_PACKSIZE AS PackSize,
 IFNULL((SELECT SUM(OnHand - IsCommited) FROM OITW W WHERE W.ItemCode = I.ItemCode), 0) AS Stock,
 IFNULL((SELECT SUM(Quantity) FROM [@GARROLIN_TEMP_CART] T WHERE T.RefId = @RefId AND IFNULL(T.UserId, @UserId) = @UserId
  AND T.ItemCode = I.ItemCode AND T.BaseDocEntry IS NULL), 0) AS CartQuantity
FROM OITM I INNER JOIN OITB G ON G.ItmsGrpCod = I.ItmsGrpCod
WHERE (@ItemGroup = '' OR I.ItmsGrpCod = @ItemGroup) AND (@ItemName = '' OR I.ItemName LIKE '%' || @ItemName || '%')
ORDER BY I.ItemCode;
GO

-- What a new document of the type (object code) for the customer in the branch starts with: series, contact,
-- sales executive, payment terms, addresses and credit limit.
CREATE PROCEDURE GARROLIN_SP_Get_CustomerLinkDetail @Branch NVARCHAR(10), @CardCode NVARCHAR(50), @ObjectCode NVARCHAR(20) AS
SELECT C.CardCode, C.CardName, N.Series, N.SeriesName, P.CntctCode AS ContactCode, P.Name AS ContactPerson, C.SlpCode, S.SlpName,
 C.GroupNum AS PaymentTerm, T.PymntGroup AS PaymentTermName, C.BillToDef AS BillToAddress, C.ShipToDef AS ShipToAddress, C.CreditLine
FROM OCRD C
 LEFT JOIN NNM1 N ON N.ObjectCode = @ObjectCode AND N.BPLId = @Branch AND N.Locked = 'N'
 LEFT JOIN OCPR P ON P.CardCode = C.CardCode LEFT JOIN OSLP S ON S.SlpCode = C.SlpCode LEFT JOIN OCTG T ON T.GroupNum = C.GroupNum
WHERE C.CardCode = @CardCode ORDER BY N.Series, P.CntctCode;
GO

-- Users logged in, with their last login time.
CREATE PROCEDURE GARROLIN_SP_Get_ActiveSessions AS
SELECT S.UserId, U.Name AS UserName, S.LoginTime FROM [@GARROLIN_TEMP_SESSION] S LEFT JOIN [@GARROLIN_MD_USRMSTR] U ON U.Code = S.UserId
ORDER BY S.UserId;
GO

-- Attachment types.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_AttachmentType AS
SELECT Code, Name FROM [@GARROLIN_ATCHTYPE] ORDER BY Code;
GO

-- The files of an attachment entry (a document's AtcEntry).
CREATE PROCEDURE GARROLIN_SP_Get_AttachmentList @DocEntry NVARCHAR(20) AS
SELECT A.AbsEntry, A.Line, A.FileName, A.FileExt, A.srcPath AS SourcePath, A.U_ATCHTYPE AS AttachmentType, T.Name AS AttachmentTypeName,
 A.FreeText AS Remarks
FROM ATC1 A LEFT JOIN [@GARROLIN_ATCHTYPE] T ON T.Code = A.U_ATCHTYPE WHERE A.AbsEntry = @DocEntry ORDER BY A.Line;
GO

-- Tax codes with their rates.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_TaxDetails AS
SELECT Code, Name, Rate FROM OSTC ORDER BY Code;
GO

-- A line's amount after discount, its tax at the tax code's rate and the total.
CREATE PROCEDURE GARROLIN_SP_Get_CalculateTaxAmount @Quantity DECIMAL(19,6), @Price DECIMAL(19,6), @DiscountPercent DECIMAL(19,6), @TaxCode NVARCHAR(20) AS
SELECT TaxCode, TaxRate, GrossAmount, DiscountAmount, Amount, TaxAmount, ROUND(Amount + TaxAmount, 2) AS TotalAmount
FROM (SELECT Code AS TaxCode, Rate AS TaxRate, ROUND(@Quantity * @Price, 2) AS GrossAmount,
  ROUND(@Quantity * @Price * @DiscountPercent / 100, 2) AS DiscountAmount, ROUND(@Quantity * @Price * (100 - @DiscountPercent) / 100, 2) AS Amount,
  ROUND(@Quantity * @Price * (100 - @DiscountPercent) / 100 * Rate / 100, 2) AS TaxAmount
 FROM OSTC WHERE Code = @TaxCode);
GO

-- Warehouses of the branch.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_Warehouse @Branch NVARCHAR(10) AS
SELECT WhsCode AS Code, WhsName AS Name FROM OWHS WHERE BPLid = @Branch ORDER BY WhsCode;
GO

-- The sales order cart: its items priced for the customer (dealer price list for dealers, base price list
-- otherwise) with the stock in the branch's warehouse.
CREATE PROCEDURE GARROLIN_SP_Get_ListForSalesOrder @RefId NVARCHAR(50), @CustomerId NVARCHAR(50), @Branch NVARCHAR(10), @UserId NVARCHAR(50) AS
SELECT T.ItemCode, I.ItemName, I.InvntryUom AS UoM, T.Quantity, P.Price, T.Quantity * P.Price AS LineTotal, H.WhsCode AS Warehouse,
 IFNULL(W.OnHand - W.IsCommited, 0) AS Stock
FROM [@GARROLIN_TEMP_CART] T INNER JOIN OITM I ON I.ItemCode = T.ItemCode INNER JOIN OCRD C ON C.CardCode = @CustomerId
 LEFT JOIN ITM1 P ON P.ItemCode = T.ItemCode AND P.PriceList = CASE WHEN C.GroupCode = 100 THEN 2 ELSE 1 END
 LEFT JOIN OWHS H ON H.BPLid = @Branch LEFT JOIN OITW W ON W.ItemCode = T.ItemCode AND W.WhsCode = H.WhsCode
WHERE T.RefId = @RefId AND IFNULL(T.UserId, @UserId) = @UserId AND T.BaseDocEntry IS NULL
ORDER BY T.ItemCode;
GO

-- The sales order cart as above, with the item's pack size and the batch stock in the branch's warehouse.
CREATE PROCEDURE GARROLIN_SP_Get_ListForSalesOrder_RALLEVIO @RefId NVARCHAR(50), @CustomerId NVARCHAR(50), @Branch NVARCHAR(10), @UserId NVARCHAR(50) AS
SELECT T.ItemCode, I.ItemName, I.InvntryUom AS UoM, I.U_PACKSIZE AS PackSize, T.Quantity, P.Price, T.Quantity * P.Price AS LineTotal,
 H.WhsCode AS Warehouse, IFNULL(W.OnHand - W.IsCommited, 0) AS Stock,
 IFNULL((SELECT SUM(B.Quantity) FROM OIBT B WHERE B.ItemCode = T.ItemCode AND B.WhsCode = H.WhsCode), 0) AS BatchStock
FROM [@GARROLIN_TEMP_CART] T INNER JOIN OITM I ON I.ItemCode = T.ItemCode INNER JOIN OCRD C ON C.CardCode = @CustomerId
 LEFT JOIN ITM1 P ON P.ItemCode = T.ItemCode AND P.PriceList = CASE WHEN C.GroupCode = 100 THEN 2 ELSE 1 END
 LEFT JOIN OWHS H ON H.BPLid = @Branch LEFT JOIN OITW W ON W.ItemCode = T.ItemCode AND W.WhsCode = H.WhsCode
WHERE T.RefId = @RefId AND IFNULL(T.UserId, @UserId) = @UserId AND T.BaseDocEntry IS NULL
ORDER BY T.ItemCode;
GO

-- Kinds of price list change.
CREATE PROCEDURE GARROLIN_SP_Get_PriceListType AS
SELECT Code, Name FROM [@GARROLIN_PRICELISTTYPE] ORDER BY Code;
GO

-- Price lists.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_PriceList AS
SELECT ListNum AS Code, ListName AS Name FROM OPLN ORDER BY ListNum;
GO

-- The items' prices in the price list, with any new price asked for and its approval state (P pending, A approved).
CREATE PROCEDURE GARROLIN_SP_Get_PriceList @PriceList NVARCHAR(10) AS
SELECT P.ItemCode, I.ItemName, P.PriceList, P.Price, P.Currency, P.U_NEWPRICE AS NewPrice, P.U_EFFDATE AS EffectiveDate,
 P.U_REMARK AS Remark, P.U_APPROVAL AS Approval
FROM ITM1 P INNER JOIN OITM I ON I.ItemCode = P.ItemCode WHERE P.PriceList = @PriceList ORDER BY P.ItemCode;
GO

-- Price changes waiting for approval.
CREATE PROCEDURE GARROLIN_SP_Get_PriceListForApproval AS
SELECT P.ItemCode, I.ItemName, P.PriceList, L.ListName, P.Price AS CurrentPrice, P.U_NEWPRICE AS NewPrice, P.U_EFFDATE AS EffectiveDate,
 P.U_REMARK AS Remark
FROM ITM1 P INNER JOIN OITM I ON I.ItemCode = P.ItemCode INNER JOIN OPLN L ON L.ListNum = P.PriceList
WHERE P.U_APPROVAL = 'P' ORDER BY P.ItemCode, P.PriceList;
GO

-- The credit memo cart: its lines taken from the customer's base document (A/R invoice 13 or return request
-- 234000031), with the base line's price and tax code.
CREATE PROCEDURE GARROLIN_SP_Get_ListForCreditMemo @RefId NVARCHAR(50), @CustomerId NVARCHAR(50), @ObjectCode NVARCHAR(20), @BaseDocEntry NVARCHAR(20) AS
SELECT T.ItemCode, I.ItemName, T.Quantity, B.Price, B.TaxCode, T.Quantity * B.Price AS LineTotal, B.WhsCode AS Warehouse,
 T.BaseObjectCode AS BaseType, T.BaseDocEntry AS BaseEntry, T.BaseLineId AS BaseLine
FROM [@GARROLIN_TEMP_CART] T INNER JOIN OITM I ON I.ItemCode = T.ItemCode
 INNER JOIN (SELECT '13' AS ObjType, H.CardCode, L.DocEntry, L.LineNum, L.Price, L.TaxCode, L.WhsCode FROM OINV H INNER JOIN INV1 L ON L.DocEntry = H.DocEntry
  UNION ALL SELECT '234000031', H.CardCode, L.DocEntry, L.LineNum, L.Price, L.TaxCode, L.WhsCode FROM ORRR H INNER JOIN RRR1 L ON L.DocEntry = H.DocEntry) B
  ON B.ObjType = T.BaseObjectCode AND B.DocEntry = T.BaseDocEntry AND B.LineNum = T.BaseLineId
WHERE T.RefId = @RefId AND T.BaseObjectCode = @ObjectCode AND T.BaseDocEntry = @BaseDocEntry AND B.CardCode = @CustomerId
ORDER BY T.BaseLineId;
GO

-- The customer's down payment invoices with the amount drawn and still available.
CREATE PROCEDURE GARROLIN_SP_Get_DropDown_AdvanceDownPayment @CustomerId NVARCHAR(50) AS
SELECT D.DocEntry, D.DocNum, D.DocDate, D.DocTotal, IFNULL(X.Drawn, 0) AS DrawnAmount, D.DocTotal - IFNULL(X.Drawn, 0) AS AvailableAmount
FROM ODPI D LEFT JOIN (SELECT BaseAbs, SUM(DrawnSum) AS Drawn FROM INV9 GROUP BY BaseAbs) X ON X.BaseAbs = D.DocEntry
WHERE D.CardCode = @CustomerId ORDER BY D.DocEntry;
GO

-- The A/R invoice cart: its items priced for the customer, with the stock in the customer's branch warehouse.
CREATE PROCEDURE GARROLIN_SP_Get_ListForARInvoice @RefId NVARCHAR(50), @CustomerId NVARCHAR(50) AS
SELECT T.ItemCode, I.ItemName, I.InvntryUom AS UoM, T.Quantity, P.Price, T.Quantity * P.Price AS LineTotal, H.WhsCode AS Warehouse,
 IFNULL(W.OnHand - W.IsCommited, 0) AS Stock
FROM [@GARROLIN_TEMP_CART] T INNER JOIN OITM I ON I.ItemCode = T.ItemCode INNER JOIN OCRD C ON C.CardCode = @CustomerId
 LEFT JOIN ITM1 P ON P.ItemCode = T.ItemCode AND P.PriceList = CASE WHEN C.GroupCode = 100 THEN 2 ELSE 1 END
 LEFT JOIN OWHS H ON H.BPLid = C.BPLId LEFT JOIN OITW W ON W.ItemCode = T.ItemCode AND W.WhsCode = H.WhsCode
WHERE T.RefId = @RefId AND T.BaseDocEntry IS NULL
ORDER BY T.ItemCode;
GO

-- The A/R down payment invoice cart: its items priced for the customer.
CREATE PROCEDURE GARROLIN_SP_Get_ListForARDownPaymentInvoice @RefId NVARCHAR(50), @CustomerId NVARCHAR(50) AS
SELECT T.ItemCode, I.ItemName, T.Quantity, P.Price, T.Quantity * P.Price AS LineTotal
FROM [@GARROLIN_TEMP_CART] T INNER JOIN OITM I ON I.ItemCode = T.ItemCode INNER JOIN OCRD C ON C.CardCode = @CustomerId
 LEFT JOIN ITM1 P ON P.ItemCode = T.ItemCode AND P.PriceList = CASE WHEN C.GroupCode = 100 THEN 2 ELSE 1 END
WHERE T.RefId = @RefId AND T.BaseDocEntry IS NULL
ORDER BY T.ItemCode;
GO

-- Tray colours.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_TreyColor AS
SELECT Code, Name FROM [@GARROLIN_TREYCOLOR] ORDER BY Code;
GO

-- Trays of the colour.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_TreyNo @TreyColorCode NVARCHAR(20) AS
SELECT Code, Code AS Name FROM [@GARROLIN_TREYNO] WHERE ColorCode = @TreyColorCode ORDER BY Code;
GO

-- Delivery terms.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_DeliveryTerm AS
SELECT Code, Name FROM [@GARROLIN_DELIVERYTERM] ORDER BY Code;
GO

-- Transporters, own fleet included.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_Transporter AS
SELECT Code, Name, Phone FROM [@GARROLIN_TRANSPORTER] ORDER BY Code;
GO

-- Transporters that are business partners' transport companies.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_BPTransporter AS
SELECT Code, Name, Phone FROM [@GARROLIN_TRANSPORTER] WHERE Type = 'B' ORDER BY Code;
GO

-- Roles with the number of menus each may use.
CREATE PROCEDURE GARROLIN_SP_Get_RoleMaster AS
SELECT R.Code, R.Name, (SELECT COUNT(*) FROM [@GARROLIN_MR_ROLEDTLS] D WHERE D.Code = R.Code) AS MenuCount
FROM [@GARROLIN_MD_ROLEMSTR] R ORDER BY R.Code;
GO

-- The customer's ship-to addresses in full.
CREATE PROCEDURE GARROLIN_SP_Get_ShipToDetails @CardCode NVARCHAR(50) AS
SELECT A.Address AS Code, A.Street, A.City, A.ZipCode, A.State, S.Name AS StateName, A.Country, Y.Name AS CountryName, A.GSTRegnNo AS GSTIN
FROM CRD1 A LEFT JOIN OCST S ON S.Code = A.State AND S.Country = A.Country LEFT JOIN OCRY Y ON Y.Code = A.Country
WHERE A.CardCode = @CardCode AND A.AdresType = 'S' ORDER BY A.LineNum;
GO

-- The menus the role may use and how (F full, R read).
CREATE PROCEDURE GARROLIN_SP_Get_RoleWiseMenuAccess @RoleCode NVARCHAR(50) AS
SELECT LineId, U_FORMCODE AS MenuCode, U_FORMNAME AS MenuName, U_AUTHTYPE AS AuthType
FROM [@GARROLIN_MR_ROLEDTLS] WHERE Code = @RoleCode ORDER BY LineId;
GO

-- The menus the role does not have yet.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_MenuList @RoleCode NVARCHAR(50) AS
SELECT Code, Name FROM [@GARROLIN_MD_MENU]
WHERE Code NOT IN (SELECT U_FORMCODE FROM [@GARROLIN_MR_ROLEDTLS] WHERE Code = @RoleCode) ORDER BY Code;
GO

-- GST registration types.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_GSTType AS
SELECT Code, Name FROM [@GARROLIN_GSTTYPE] ORDER BY Code;
GO

-- Countries.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_Country AS
SELECT Code, Name FROM OCRY ORDER BY Name;
GO

-- States of the country.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_State @Country NVARCHAR(10) AS
SELECT Code, Name FROM OCST WHERE Country = @Country ORDER BY Name;
GO

-- Portal users with their customer, role and default branch (no passwords).
CREATE PROCEDURE GARROLIN_SP_Get_UserMaster AS
SELECT U.Code AS UserCode, U.Name AS UserName, U.U_CARDCODE AS CardCode, U.U_EMPLCODE AS EmployeeCode, U.U_ROLE AS Role, R.Name AS RoleName,
 U.U_BRANCH AS Branch, B.BPLName AS BranchName, U.U_ACTIVE AS Active
FROM [@GARROLIN_MD_USRMSTR] U LEFT JOIN [@GARROLIN_MD_ROLEMSTR] R ON R.Code = U.U_ROLE LEFT JOIN OBPL B ON B.BPLId = U.U_BRANCH
ORDER BY U.Code;
GO

-- Roles.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_Role AS
SELECT Code, Name FROM [@GARROLIN_MD_ROLEMSTR] ORDER BY Code;
GO

-- The company's accounts at the bank.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_BankAccountList @BankCode NVARCHAR(20) AS
SELECT Account AS AccountNumber, Branch, IFSC FROM [@GARROLIN_HOUSEBANK] WHERE BankCode = @BankCode ORDER BY Account;
GO

-- Banks the company has accounts at (its house banks).
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_CompanyHouseBankList AS
SELECT B.BankCode, B.BankName FROM [@GARROLIN_BANK] B
WHERE EXISTS (SELECT 1 FROM [@GARROLIN_HOUSEBANK] H WHERE H.BankCode = B.BankCode) ORDER BY B.BankCode;
GO

-- Customers an incoming payment can be for: the caller's own customer, all customers for a user without one.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_CustomerforPayment @CardCode NVARCHAR(50) AS
SELECT CardCode, CardName FROM OCRD WHERE CardType = 'C' AND (@CardCode = '' OR CardCode = @CardCode) ORDER BY CardCode;
GO

-- A house bank account: bank, branch, IFSC and G/L account.
CREATE PROCEDURE GARROLIN_SP_Get_CompanyHouseBank @AccountNumber NVARCHAR(50) AS
SELECT H.Account AS AccountNumber, H.BankCode, B.BankName, H.Branch, H.IFSC, H.GLAccount
FROM [@GARROLIN_HOUSEBANK] H INNER JOIN [@GARROLIN_BANK] B ON B.BankCode = H.BankCode WHERE H.Account = @AccountNumber;
GO

-- The customer's documents of the base type (13 A/R invoice, 234000031 return request, 15 delivery, 17 sales order)
-- with the number of their lines already in the cart.
CREATE PROCEDURE GARROLIN_SP_Get_BaseDocummentList @RefId NVARCHAR(50), @CustomerId NVARCHAR(50), @BaseType NVARCHAR(20) AS
SELECT D.ObjType, D.DocEntry, D.DocNum, D.DocDate, D.DocTotal, D.DocStatus,
 (SELECT COUNT(*) FROM [@GARROLIN_TEMP_CART] T WHERE T.RefId = @RefId AND T.BaseObjectCode = @BaseType AND T.BaseDocEntry = D.DocEntry) AS CartLines
FROM (SELECT ObjType, DocEntry, DocNum, DocDate, DocTotal, DocStatus, CardCode FROM OINV WHERE @BaseType = '13'
 UNION ALL SELECT ObjType, DocEntry, DocNum, DocDate, DocTotal, DocStatus, CardCode FROM ORRR WHERE @BaseType = '234000031'
 UNION ALL SELECT ObjType, DocEntry, DocNum, DocDate, DocTotal, DocStatus, CardCode FROM ODLN WHERE @BaseType = '15'
 UNION ALL SELECT ObjType, DocEntry, DocNum, DocDate, DocTotal, DocStatus, CardCode FROM ORDR WHERE @BaseType = '17') D
WHERE D.CardCode = @CustomerId ORDER BY D.DocEntry;
GO

-- Batch numbers of the item in stock.
CREATE PROCEDURE GARROLIN_SP_Get_BatchNumber @ItemCode NVARCHAR(50) AS
SELECT BatchNum AS Code, BatchNum AS Name FROM OIBT WHERE ItemCode = @ItemCode AND Quantity > 0 GROUP BY BatchNum ORDER BY BatchNum;
GO

-- The item's batches in stock with the quantity already picked from each for the cart.
CREATE PROCEDURE GARROLIN_SP_Get_BatchList @RefId NVARCHAR(50), @ItemCode NVARCHAR(50) AS
SELECT B.BatchNum AS BatchNo, B.WhsCode AS Warehouse, B.Quantity, B.ExpDate,
 IFNULL((SELECT SUM(T.Quantity) FROM [@GARROLIN_TEMP_BATCH] T WHERE T.RefId = @RefId AND T.ItemCode = B.ItemCode AND T.BatchNo = B.BatchNum), 0) AS SelectedQty
FROM OIBT B WHERE B.ItemCode = @ItemCode AND B.Quantity > 0 ORDER BY B.BatchNum, B.WhsCode;
GO

-- The item's batches in stock for a sales order, the first to expire first.
CREATE PROCEDURE GARROLIN_SP_Get_BatchList_For_SO @ItemCode NVARCHAR(50) AS
SELECT BatchNum AS BatchNo, WhsCode AS Warehouse, Quantity, ExpDate FROM OIBT
WHERE ItemCode = @ItemCode AND Quantity > 0 ORDER BY ExpDate, BatchNum;
GO

-- A/R invoices by branch, customer and date range (empty filters match all) with their e-invoice state.
CREATE PROCEDURE GARROLIN_SP_Get_AR_InvoiceListFor_EInvoice @Branch NVARCHAR(10), @CustomerId NVARCHAR(50), @FromDate NVARCHAR(10), @ToDate NVARCHAR(10) AS
SELECT O.DocEntry, O.DocNum, O.DocDate, O.CardCode, C.CardName, A.GSTRegnNo AS GSTIN, O.DocTotal, IFNULL(X.FormNo, '') AS Irn,
 O.U_ACKNO AS AckNo, O.U_ACKDT AS AckDate, O.U_WAYBILNO AS EWayBillNo,
 CASE WHEN IFNULL(X.FormNo, '') = '' THEN 'Pending' ELSE 'Generated' END AS EInvoiceStatus
FROM OINV O INNER JOIN OCRD C ON C.CardCode = O.CardCode
 LEFT JOIN CRD1 A ON A.CardCode = O.CardCode AND A.Address = IFNULL(O.PayToCode, C.BillToDef) AND A.AdresType = 'B'
 LEFT JOIN INV12 X ON X.DocEntry = O.DocEntry
WHERE (@Branch = '' OR O.BPLId = @Branch) AND (@CustomerId = '' OR O.CardCode = @CustomerId)
 AND (@FromDate = '' OR O.DocDate >= @FromDate) AND (@ToDate = '' OR O.DocDate <= @ToDate)
ORDER BY O.DocDate, O.DocEntry;
GO

-- The customer's documents in the header table (OINV A/R invoices or ORRR return requests).
CREATE PROCEDURE GARROLIN_SP_Get_BaseDocumentDetails @TableName NVARCHAR(20), @CustomerId NVARCHAR(50) AS
SELECT D.ObjType, D.DocEntry, D.DocNum, D.DocDate, D.CardCode, D.NumAtCard, D.DocTotal
FROM (SELECT ObjType, DocEntry, DocNum, DocDate, CardCode, NumAtCard, DocTotal FROM OINV WHERE @TableName = 'OINV'
 UNION ALL SELECT ObjType, DocEntry, DocNum, DocDate, CardCode, NumAtCard, DocTotal FROM ORRR WHERE @TableName = 'ORRR') D
WHERE D.CardCode = @CustomerId ORDER BY D.DocEntry;
GO

-- The document's lines in the line table (INV1 or RRR1) with the quantity already in the cart from each.
CREATE PROCEDURE GARROLIN_SP_Get_BaseDocumentItemDetails @RefID NVARCHAR(50), @TableName NVARCHAR(20), @DocEntry NVARCHAR(20) AS
SELECT L.ObjType, L.DocEntry, L.LineNum, L.ItemCode, I.ItemName, L.Quantity, L.Price, L.LineTotal, L.TaxCode, L.WhsCode AS Warehouse,
 IFNULL((SELECT SUM(T.Quantity) FROM [@GARROLIN_TEMP_CART] T WHERE T.RefId = @RefID AND T.BaseObjectCode = L.ObjType
  AND T.BaseDocEntry = L.DocEntry AND T.BaseLineId = L.LineNum), 0) AS CartQuantity
FROM (SELECT '13' AS ObjType, DocEntry, LineNum, ItemCode, Quantity, Price, LineTotal, TaxCode, WhsCode FROM INV1
  WHERE @TableName = 'INV1' AND DocEntry = @DocEntry
 UNION ALL SELECT '234000031', DocEntry, LineNum, ItemCode, Quantity, Price, LineTotal, TaxCode, WhsCode FROM RRR1
  WHERE @TableName = 'RRR1' AND DocEntry = @DocEntry) L
 INNER JOIN OITM I ON I.ItemCode = L.ItemCode
ORDER BY L.LineNum;
GO

-- The stock conversion cart's items of the type (GoodReceipt or GoodIssue) with the stock in the customer's
-- branch warehouse (no warehouse for a user without a customer).
CREATE PROCEDURE GARROLIN_SP_Get_ListForStockConversion @RefID NVARCHAR(50), @CustomerId NVARCHAR(50), @Type NVARCHAR(20) AS
SELECT S.ItemCode, I.ItemName, I.U_THICKNESS AS Thickness, I.U_PACKSIZE AS PackSize, S.Type, H.WhsCode AS Warehouse,
 IFNULL(W.OnHand - W.IsCommited, 0) AS Stock
FROM [@GARROLIN_TEMP_STOCKCONV] S INNER JOIN OITM I ON I.ItemCode = S.ItemCode LEFT JOIN OCRD C ON C.CardCode = @CustomerId
 LEFT JOIN OWHS H ON H.BPLid = C.BPLId LEFT JOIN OITW W ON W.ItemCode = S.ItemCode AND W.WhsCode = H.WhsCode
WHERE S.RefId = @RefID AND S.Type = @Type ORDER BY S.ItemCode;
GO

-- Items to pick for stock conversion, by group and thickness (empty filters match all), marked when already in
-- the cart for the type.
CREATE PROCEDURE GARROLIN_SP_Get_CartItemListForStockConversion @RefId NVARCHAR(50), @ItemGroup NVARCHAR(10), @Type NVARCHAR(20), @ItemThickness NVARCHAR(20) AS
SELECT I.ItemCode, I.ItemName, I.U_THICKNESS AS Thickness, I.U_PACKSIZE AS PackSize,
 CASE WHEN EXISTS (SELECT 1 FROM [@GARROLIN_TEMP_STOCKCONV] S WHERE S.RefId = @RefId AND S.Type = @Type AND S.ItemCode = I.ItemCode)
  THEN 'Y' ELSE 'N' END AS InCart
FROM OITM I
WHERE (@ItemGroup = '' OR I.ItmsGrpCod = @ItemGroup) AND (@ItemThickness = '' OR I.U_THICKNESS = @ItemThickness)
ORDER BY I.ItemCode;
GO

-- Stock of the item (all items when empty) in the warehouse: on hand, committed and available.
CREATE PROCEDURE GARROLIN_SP_Get_ItemwiseStockBasedon_Warehouse @WarehouseCode NVARCHAR(20), @ItemCode NVARCHAR(50) AS
SELECT W.ItemCode, I.ItemName, W.WhsCode AS Warehouse, W.OnHand, W.IsCommited AS Committed, W.OnHand - W.IsCommited AS Available
FROM OITW W INNER JOIN OITM I ON I.ItemCode = W.ItemCode
WHERE W.WhsCode = @WarehouseCode AND (@ItemCode = '' OR W.ItemCode = @ItemCode) ORDER BY W.ItemCode;
GO

-- Item thicknesses.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_ItemThickness AS
SELECT DISTINCT U_THICKNESS AS Code, U_THICKNESS AS Name FROM OITM WHERE IFNULL(U_THICKNESS, '') <> '' ORDER BY U_THICKNESS;
GO

-- Sales orders to assign to trays, by order, customer and the customer's area (empty filters match all), with
-- any tray already assigned. The cart RefID plays no part.
CREATE PROCEDURE GARROLIN_SP_Get_CartAssignmentSODetails @RefID NVARCHAR(50), @SODocEntry NVARCHAR(20), @CustomerId NVARCHAR(50), @Area NVARCHAR(50) AS
SELECT O.DocEntry AS SODocEntry, O.DocNum AS SONo, O.DocDate AS SODate, O.CardCode, C.CardName, C.U_ROOT AS Root, C.U_AREA AS Area,
 O.DocTotal, O.U_STATUS AS Status, A.U_TREYCOL AS TreyColor, A.U_TREYNO AS TreyNo
FROM ORDR O INNER JOIN OCRD C ON C.CardCode = O.CardCode LEFT JOIN [@GARROLIN_DR_CARTASGD] A ON A.U_SODocEntry = O.DocEntry
WHERE (@SODocEntry = '' OR O.DocEntry = @SODocEntry) AND (@CustomerId = '' OR O.CardCode = @CustomerId) AND (@Area = '' OR C.U_AREA = @Area)
ORDER BY O.DocEntry;
GO

-- Delivery roots.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_Root AS
SELECT Code, Name FROM [@GARROLIN_ROOT] ORDER BY Code;
GO

-- Areas with their root.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_Area AS
SELECT Code, Name, RootCode AS Root FROM [@GARROLIN_AREA] ORDER BY Code;
GO

-- Open sales orders.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_SalesOrder AS
SELECT O.DocEntry AS Code, 'SO ' || O.DocNum || ' - ' || C.CardName AS Name FROM ORDR O INNER JOIN OCRD C ON C.CardCode = O.CardCode
WHERE IFNULL(O.DocStatus, 'O') = 'O' ORDER BY O.DocEntry;
GO

-- Open sales orders to check, with their portal status (O open, AS cart assigned, SC at shops, QC checked, ...).
CREATE PROCEDURE GARROLIN_SP_Get_SalesOrderListForQC AS
SELECT O.DocEntry AS SODocEntry, O.DocNum AS SONo, O.DocDate AS SODate, O.CardCode, C.CardName, O.DocTotal, O.U_STATUS AS Status,
 (SELECT COUNT(*) FROM RDR1 L WHERE L.DocEntry = O.DocEntry) AS Lines
FROM ORDR O INNER JOIN OCRD C ON C.CardCode = O.CardCode WHERE IFNULL(O.DocStatus, 'O') = 'O' ORDER BY O.DocEntry;
GO

-- The sales order's lines to check, with the stock in their warehouse.
CREATE PROCEDURE GARROLIN_SP_Get_SalesOrderItemListForQC @SODocKey NVARCHAR(20) AS
SELECT L.DocEntry AS SODocEntry, L.LineNum, L.ItemCode, I.ItemName, L.Quantity, L.WhsCode AS Warehouse, IFNULL(W.OnHand, 0) AS OnHand
FROM RDR1 L INNER JOIN OITM I ON I.ItemCode = L.ItemCode LEFT JOIN OITW W ON W.ItemCode = L.ItemCode AND W.WhsCode = L.WhsCode
WHERE L.DocEntry = @SODocKey ORDER BY L.LineNum;
GO

-- Open deliveries to invoice.
CREATE PROCEDURE GARROLIN_SP_Get_DeliveryList AS
SELECT D.DocEntry, D.DocNum, D.DocDate, D.CardCode, C.CardName, D.DocTotal FROM ODLN D INNER JOIN OCRD C ON C.CardCode = D.CardCode
WHERE IFNULL(D.DocStatus, 'O') = 'O' ORDER BY D.DocEntry;
GO

-- The delivered lines of the sales order.
CREATE PROCEDURE GARROLIN_SP_Get_DeliveryItemListForAR @SODocKey NVARCHAR(20) AS
SELECT L.DocEntry AS DODocEntry, L.LineNum AS DOLineNum, L.BaseEntry AS SODocEntry, L.BaseLine AS SOLineNum, L.ItemCode, I.ItemName,
 L.Quantity, L.Price, L.LineTotal, L.TaxCode
FROM DLN1 L INNER JOIN OITM I ON I.ItemCode = L.ItemCode
WHERE L.BaseType = 17 AND L.BaseEntry = @SODocKey ORDER BY L.DocEntry, L.LineNum;
GO

-- A/R invoices of the customers on the root, with their dispatch details where recorded.
CREATE PROCEDURE GARROLIN_SP_Get_ARInvoiceForDispatch @Root NVARCHAR(20) AS
SELECT O.DocEntry AS DocKey, O.DocNum, O.DocDate, O.CardCode, C.CardName, C.U_AREA AS Area, O.DocTotal,
 D.ScheduleTime, D.PickupTime, D.Transport, D.VehicleNo
FROM OINV O INNER JOIN OCRD C ON C.CardCode = O.CardCode LEFT JOIN [@GARROLIN_DISPATCH] D ON D.DocKey = O.DocEntry
WHERE C.U_ROOT = @Root ORDER BY O.DocEntry;
GO

-- A/R invoices with their dispatch and proof of delivery details, those without a proof of delivery first.
CREATE PROCEDURE GARROLIN_SP_Get_ARInvoiceForPOD AS
SELECT O.DocEntry AS DocKey, O.DocNum, O.DocDate, O.CardCode, C.CardName, D.Transport, D.VehicleNo, D.PickupTime,
 D.PODDate, D.PODTime, D.PODRemark
FROM OINV O INNER JOIN OCRD C ON C.CardCode = O.CardCode LEFT JOIN [@GARROLIN_DISPATCH] D ON D.DocKey = O.DocEntry
ORDER BY D.PODDate IS NOT NULL, O.DocEntry;
GO

-- Vehicles of the transporter.
CREATE PROCEDURE GARROLIN_SP_Get_Dropdown_VehcileNo @TrasportCode NVARCHAR(20) AS
SELECT VehicleNo AS Code, VehicleNo || ' (' || VehicleType || ')' AS Name FROM [@GARROLIN_VEHICLE] WHERE TransCode = @TrasportCode ORDER BY VehicleNo;
GO

-- The active scheme's discount for the quantity (its slab; 0 when no slab applies) and the amounts at the price.
CREATE PROCEDURE GARROLIN_SP_GetSchemeDiscountPercentage_RALLEVIO @Scheme NVARCHAR(20), @Quantity DECIMAL(19,6), @Price DECIMAL(19,6) AS
SELECT S.Code AS Scheme, S.Name AS SchemeName, IFNULL(L.DiscPrcnt, 0) AS DiscountPercent, ROUND(@Quantity * @Price, 2) AS GrossAmount,
 ROUND(@Quantity * @Price * IFNULL(L.DiscPrcnt, 0) / 100, 2) AS DiscountAmount,
 ROUND(@Quantity * @Price * (100 - IFNULL(L.DiscPrcnt, 0)) / 100, 2) AS NetAmount
FROM [@GARROLIN_SCHEME] S LEFT JOIN [@GARROLIN_SCHEMESLAB] L ON L.Code = S.Code
 AND L.FromQty = (SELECT MAX(FromQty) FROM [@GARROLIN_SCHEMESLAB] WHERE Code = S.Code AND FromQty <= @Quantity)
WHERE S.Code = @Scheme AND S.Active = 'Y';
GO
