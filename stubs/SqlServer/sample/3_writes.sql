-- Sample company database DEMOCO: the procedures the write jobs call. Item lists arrive as one XML
-- parameter (@XML_Object); XMLROWS turns it into rows for json_each. Lists of codes arrive joined with ';'.

CREATE TABLE [@GARROLIN_SO_BATCH] (SODocEntry INTEGER, ItemCode TEXT, BatchNo TEXT, Quantity REAL);
GO

-- Series for an object type in the business partner's branch (any branch without one), with today's date as
-- yyyyMMdd and the branch's first warehouse.
CREATE PROCEDURE GARROLIN_SP_GetSeriesDetails @CardCode NVARCHAR(50), @ObjType NVARCHAR(50) AS
SELECT N.Series, N.SeriesName, CONVERT(VARCHAR(10), GETDATE(), 112) AS DocDate, N.BPLId,
 (SELECT MIN(W.WhsCode) FROM OWHS W WHERE W.BPLid = N.BPLId) AS U_WHSCODE
FROM NNM1 N INNER JOIN OFPR O ON O.Indicator = N.Indicator
WHERE N.ObjectCode = @ObjType AND N.Locked = 'N' AND O.PeriodStat IN ('N', 'C')
 AND N.BPLId = IFNULL((SELECT BPLId FROM OCRD WHERE CardCode = @CardCode), N.BPLId)
ORDER BY N.Series LIMIT 1;
GO

-- The number a document shows: its series name and number, e.g. SO/3.
CREATE PROCEDURE GARROLIN_SP_GetDocumentNumberByDocEntry @ObjType NVARCHAR(20), @DocEntry INT AS
SELECT IFNULL(N.SeriesName || '/', '') || T.DocNum AS DocNum
FROM (SELECT DocEntry, DocNum, Series, '13' AS ObjType FROM OINV UNION ALL SELECT DocEntry, DocNum, Series, '14' FROM ORIN
 UNION ALL SELECT DocEntry, DocNum, Series, '15' FROM ODLN UNION ALL SELECT DocEntry, DocNum, Series, '16' FROM ORDN
 UNION ALL SELECT DocEntry, DocNum, Series, '17' FROM ORDR UNION ALL SELECT DocEntry, DocNum, Series, '18' FROM OPCH
 UNION ALL SELECT DocEntry, DocNum, Series, '59' FROM OIGN UNION ALL SELECT DocEntry, DocNum, Series, '60' FROM OIGE
 UNION ALL SELECT DocEntry, DocNum, Series, '203' FROM ODPI) T
LEFT JOIN NNM1 N ON N.Series = T.Series
WHERE T.ObjType = @ObjType AND T.DocEntry = @DocEntry;
GO

-- A row with the reason when the warehouse has less of the item than asked; no row when there is enough.
CREATE PROCEDURE GARROLIN_SP_Get_AvailableQty @ItemCode NVARCHAR(50), @WhsCode NVARCHAR(20), @Quantity DECIMAL(19,6) AS
SELECT 'Item ' || @ItemCode || ' has only ' || printf('%g', A.Qty) || ' available in warehouse ' || @WhsCode || '.' AS RetMessage
FROM (SELECT IFNULL((SELECT OnHand - IsCommited FROM OITW WHERE ItemCode = @ItemCode AND WhsCode = @WhsCode), 0) AS Qty) A
WHERE A.Qty < @Quantity;
GO

-- Open down payment invoices of the customer in the branch, with what is left to draw.
CREATE PROCEDURE GARROLIN_SP_GET_DownPaymentDetails @Branch INT, @CustomerId NVARCHAR(50) AS
SELECT D.DocEntry, D.DocNum, D.DocTotal, D.DocTotal - IFNULL((SELECT SUM(DrawnSum) FROM INV9 WHERE BaseAbs = D.DocEntry), 0) AS Balance
FROM ODPI D
WHERE D.CardCode = @CustomerId AND D.BPLId = @Branch AND D.DpmType = 1
 AND D.DocTotal - IFNULL((SELECT SUM(DrawnSum) FROM INV9 WHERE BaseAbs = D.DocEntry), 0) > 0
ORDER BY D.DocEntry;
GO

-- An A/R invoice to copy into a purchase bill from the company's supplier: header, lines, batches.
CREATE PROCEDURE GARROLIN_SP_Get_ARInvocieDetailsByDocKey @DocKey INT AS
SELECT 'V0001' AS CardCode, I.SlpCode, I.BPLId, CONVERT(VARCHAR(10), I.DocDate, 112) AS InvDate,
 IFNULL(N.SeriesName || '/', '') || I.DocNum AS InvNo, strftime('%d/%m/%Y', I.DocDate) AS InvDateDsp,
 I.DocCur AS Currency, I.GroupNum AS PayTerm, I.TrnspCode AS ShippingType
FROM OINV I LEFT JOIN NNM1 N ON N.Series = I.Series WHERE I.DocEntry = @DocKey;
SELECT ItemCode, WhsCode AS Whse, Quantity, Price, IFNULL(DiscPrcnt, 0) AS DiscPrcnt, U_SCHEME AS Scheme
FROM INV1 WHERE DocEntry = @DocKey ORDER BY LineNum;
SELECT ItemCode, BatchNum AS BatchNo, Quantity FROM IBT1 WHERE BaseType = 13 AND BaseEntry = @DocKey;
GO

-- Batches picked for a document line: from the batch cart, or from the delivery posting rows.
CREATE PROCEDURE GARROLIN_SP_Get_BatchDetailsFromTempTable @RefId NVARCHAR(50), @DocEntry NVARCHAR(20), @LineNum NVARCHAR(20), @ItemCode NVARCHAR(50) AS
SELECT BatchNo, Quantity FROM [@GARROLIN_TEMP_BATCH]
WHERE RefId = @RefId AND ItemCode = @ItemCode AND IFNULL(DocEntry, '') = @DocEntry AND IFNULL(LineNum, '') = @LineNum
UNION ALL
SELECT BATCHNO, QUANTITY FROM [@GARROLIN_TEMP_DELIVERYPOST]
WHERE REFID = @RefId AND ITEMCODE = @ItemCode AND DOCENTRY = @DocEntry AND LINENUM = @LineNum AND IFNULL(BATCHNO, '') <> '';
GO

-- A delivery of the sales order: its header, then its lines.
CREATE PROCEDURE GARROLIN_SP_Get_DeliveryListForAR @SODocEntry INT, @DODocKey INT AS
SELECT DocEntry, DocNum, CardCode, DocDate, DocTotal FROM ODLN WHERE DocEntry = @DODocKey;
SELECT L.DocEntry AS DODocEntry, L.LineNum AS DOLineNum, H.CardCode, L.ItemCode, L.Quantity
FROM DLN1 L INNER JOIN ODLN H ON H.DocEntry = L.DocEntry
WHERE L.DocEntry = @DODocKey AND L.BaseType = 17 AND L.BaseEntry = @SODocEntry ORDER BY L.LineNum;
GO

-- Cart: items put in, replacing the same item.
CREATE PROCEDURE GARROLIN_SP_Post_SaveCartItem @RefId NVARCHAR(50), @XML_Object NVARCHAR(MAX) AS
DELETE FROM [@GARROLIN_TEMP_CART] WHERE RefId = @RefId AND BaseDocEntry IS NULL
 AND ItemCode IN (SELECT json_extract(value, '$.ItemCode') FROM json_each(XMLROWS(@XML_Object)));
INSERT INTO [@GARROLIN_TEMP_CART] (RefId, ItemCode, Quantity)
 SELECT @RefId, json_extract(value, '$.ItemCode'), json_extract(value, '$.Quantity') FROM json_each(XMLROWS(@XML_Object));
SELECT '-0000' AS ReturnCode, changes() || ' item(s) saved in the cart.' AS ReturnMsg;
GO

-- Cart: lines of a base document (A/R invoice 13 or return request 234000031) with their quantities.
CREATE PROCEDURE GARROLIN_SP_Post_BaseDocumentSaveCartItem @RefId NVARCHAR(50), @XML_Object NVARCHAR(MAX) AS
INSERT INTO [@GARROLIN_TEMP_CART] (RefId, ItemCode, Quantity, BaseDocEntry, BaseLineId, BaseObjectCode)
 SELECT @RefId, X.ItemCode, B.Quantity, X.BaseDocEntry, X.BaseLineId, X.BaseObjectCode
 FROM (SELECT json_extract(value, '$.ItemCode') AS ItemCode, json_extract(value, '$.BaseDocEntry') AS BaseDocEntry,
        json_extract(value, '$.BaseLineId') AS BaseLineId, json_extract(value, '$.BaseObjectCode') AS BaseObjectCode
       FROM json_each(XMLROWS(@XML_Object))) X
 INNER JOIN (SELECT '13' AS ObjType, DocEntry, LineNum, ItemCode, Quantity FROM INV1
             UNION ALL SELECT '234000031', DocEntry, LineNum, ItemCode, Quantity FROM RRR1) B
  ON B.ObjType = X.BaseObjectCode AND B.DocEntry = X.BaseDocEntry AND B.LineNum = X.BaseLineId AND B.ItemCode = X.ItemCode;
SELECT '-0000' AS ReturnCode, changes() || ' base document line(s) saved in the cart.' AS ReturnMsg;
GO

CREATE PROCEDURE GARROLIN_SP_Post_BaseRemoveCartItem @RefId NVARCHAR(50), @ItemCode NVARCHAR(MAX) AS
DELETE FROM [@GARROLIN_TEMP_CART] WHERE RefId = @RefId AND BaseDocEntry IS NOT NULL AND instr(';' || @ItemCode || ';', ';' || ItemCode || ';') > 0;
SELECT '-0000' AS ReturnCode, changes() || ' base document line(s) removed from the cart.' AS ReturnMsg;
GO

CREATE PROCEDURE GARROLIN_SP_Post_RemoveCartItem @RefId NVARCHAR(50), @ItemCode NVARCHAR(MAX) AS
DELETE FROM [@GARROLIN_TEMP_CART] WHERE RefId = @RefId AND BaseDocEntry IS NULL AND instr(';' || @ItemCode || ';', ';' || ItemCode || ';') > 0;
SELECT '-0000' AS ReturnCode, changes() || ' item(s) removed from the cart.' AS ReturnMsg;
GO

-- The cart once its document is posted.
CREATE PROCEDURE GARROLIN_SP_DeleteProcessedItem @RefId NVARCHAR(50) AS
DELETE FROM [@GARROLIN_TEMP_CART] WHERE RefId = @RefId;
DELETE FROM [@GARROLIN_TEMP_BATCH] WHERE RefId = @RefId;
GO

CREATE PROCEDURE GARROLIN_SP_Post_RemoveActiveSession @UserId NVARCHAR(MAX) AS
DELETE FROM [@GARROLIN_TEMP_SESSION] WHERE instr(';' || @UserId || ';', ';' || UserId || ';') > 0;
SELECT '-0000' AS ReturnCode, changes() || ' session(s) removed.' AS ReturnMsg;
GO

-- Batches picked for document lines, replacing the same batch of the same line.
CREATE PROCEDURE GARROLIN_SP_Post_SaveBatch_Details @RefId NVARCHAR(50), @XML_Object NVARCHAR(MAX) AS
DELETE FROM [@GARROLIN_TEMP_BATCH] WHERE RefId = @RefId AND EXISTS (SELECT 1 FROM json_each(XMLROWS(@XML_Object)) X
 WHERE json_extract(X.value, '$.ItemCode') = ItemCode AND json_extract(X.value, '$.BatchNo') = BatchNo
  AND IFNULL(json_extract(X.value, '$.DocEntry'), '') = IFNULL(DocEntry, '') AND IFNULL(json_extract(X.value, '$.LineNum'), '') = IFNULL(LineNum, ''));
INSERT INTO [@GARROLIN_TEMP_BATCH] (RefId, DocEntry, LineNum, ItemCode, BatchNo, Quantity)
 SELECT @RefId, IFNULL(json_extract(value, '$.DocEntry'), ''), IFNULL(json_extract(value, '$.LineNum'), ''), json_extract(value, '$.ItemCode'),
  json_extract(value, '$.BatchNo'), json_extract(value, '$.Quantity') FROM json_each(XMLROWS(@XML_Object));
SELECT '-0000' AS ReturnCode, changes() || ' batch line(s) saved.' AS ReturnMsg;
GO

CREATE PROCEDURE GARROLIN_SP_Post_RemoveBatchItem @RefId NVARCHAR(50), @ItemCode NVARCHAR(MAX) AS
DELETE FROM [@GARROLIN_TEMP_BATCH] WHERE RefId = @RefId AND instr(';' || @ItemCode || ';', ';' || ItemCode || ';') > 0;
SELECT '-0000' AS ReturnCode, changes() || ' batch line(s) removed.' AS ReturnMsg;
GO

CREATE PROCEDURE GARROLIN_SP_DeleteProcessedBatch @RefId NVARCHAR(50) AS
DELETE FROM [@GARROLIN_TEMP_BATCH] WHERE RefId = @RefId;
GO

-- The role's menus whose codes are joined with ";" in @MenuCode.
CREATE PROCEDURE GARROLIN_SP_Post_DeleteRoleDetails @RoleCode NVARCHAR(50), @MenuCode NVARCHAR(MAX) AS
DELETE FROM [@GARROLIN_MR_ROLEDTLS] WHERE Code = @RoleCode AND instr(';' || @MenuCode || ';', ';' || U_FORMCODE || ';') > 0;
SELECT CASE WHEN changes() > 0 THEN '-0000' ELSE '-2222' END AS ReturnCode,
 CASE WHEN changes() > 0 THEN 'Menu ' || @MenuCode || ' removed from role ' || @RoleCode || '.' ELSE 'Role ' || @RoleCode || ' has no menu ' || @MenuCode || '.' END AS ReturnMsg;
GO

-- Users' roles, and their passwords where a new one is given.
CREATE PROCEDURE GARROLIN_SP_Post_UdpateUserMaster @RefId NVARCHAR(50), @XML_Object NVARCHAR(MAX) AS
UPDATE [@GARROLIN_MD_USRMSTR] SET
 U_ROLE = (SELECT json_extract(X.value, '$.Role') FROM json_each(XMLROWS(@XML_Object)) X WHERE json_extract(X.value, '$.UserCode') = Code),
 U_PASSWORD = IFNULL((SELECT NULLIF(json_extract(X.value, '$.ChangePassword'), '') FROM json_each(XMLROWS(@XML_Object)) X WHERE json_extract(X.value, '$.UserCode') = Code), U_PASSWORD)
WHERE Code IN (SELECT json_extract(value, '$.UserCode') FROM json_each(XMLROWS(@XML_Object)));
SELECT '-0000' AS ReturnCode, changes() || ' user(s) updated.' AS ReturnMsg;
GO

CREATE PROCEDURE GARROLIN_SP_Post_UpdateDefaultBranch @UserCode NVARCHAR(50), @Branch INT AS
UPDATE [@GARROLIN_MD_USRMSTR] SET U_BRANCH = @Branch WHERE Code = @UserCode AND @Branch IN (SELECT BPLId FROM OBPL);
SELECT CASE WHEN changes() > 0 THEN '-0000' ELSE '-2222' END AS ReturnCode,
 CASE WHEN changes() > 0 THEN 'Default branch updated.' ELSE 'Branch ' || IFNULL(@Branch, '') || ' not found.' END AS ReturnMsg;
GO

-- Stock conversion cart: items to receive (GoodReceipt) or to issue (GoodIssue).
CREATE PROCEDURE GARROLIN_SP_Post_SaveCartItemListForStockConversion @RefId NVARCHAR(50), @XML_Object NVARCHAR(MAX) AS
INSERT INTO [@GARROLIN_TEMP_STOCKCONV] (RefId, ItemCode, Type)
 SELECT @RefId, json_extract(value, '$.ItemCode'), json_extract(value, '$.Type') FROM json_each(XMLROWS(@XML_Object)) X
 WHERE NOT EXISTS (SELECT 1 FROM [@GARROLIN_TEMP_STOCKCONV] S WHERE S.RefId = @RefId
  AND S.ItemCode = json_extract(X.value, '$.ItemCode') AND S.Type = json_extract(X.value, '$.Type'));
SELECT '-0000' AS ReturnCode, changes() || ' item(s) saved for stock conversion.' AS ReturnMsg;
GO

CREATE PROCEDURE GARROLIN_SP_Post_RemoveCartItemListForStockConversion @RefId NVARCHAR(50), @Type NVARCHAR(20), @ItemCode NVARCHAR(MAX) AS
DELETE FROM [@GARROLIN_TEMP_STOCKCONV] WHERE RefId = @RefId AND Type = @Type AND instr(';' || @ItemCode || ';', ';' || ItemCode || ';') > 0;
SELECT '-0000' AS ReturnCode, changes() || ' item(s) removed from stock conversion.' AS ReturnMsg;
GO

CREATE PROCEDURE GARROLIN_SP_DeleteProcessedItemForStockConversion @RefId NVARCHAR(50), @Type NVARCHAR(20) AS
DELETE FROM [@GARROLIN_TEMP_STOCKCONV] WHERE RefId = @RefId AND Type = @Type;
GO

-- Dispatch details of A/R invoices, then their proof of delivery.
CREATE PROCEDURE GARROLIN_SP_Post_UdpateDispatch @RefId NVARCHAR(50), @XML_Object NVARCHAR(MAX) AS
INSERT OR REPLACE INTO [@GARROLIN_DISPATCH] (DocKey, SODocEntry, ScheduleTime, PickupTime, Transport, VehicleNo, Rider, Contact)
 SELECT json_extract(value, '$.DocKey'), json_extract(value, '$.SODocEntry'), json_extract(value, '$.ScheduleTime'), json_extract(value, '$.PickupTime'),
  json_extract(value, '$.Transport'), json_extract(value, '$.VehicleNo'), json_extract(value, '$.Rider'), json_extract(value, '$.Contact')
 FROM json_each(XMLROWS(@XML_Object)) WHERE json_extract(value, '$.DocKey') IN (SELECT DocEntry FROM OINV);
SELECT '-0000' AS ReturnCode, changes() || ' invoice(s) dispatched.' AS ReturnMsg;
GO

CREATE PROCEDURE GARROLIN_SP_Post_UdpatePOD @RefId NVARCHAR(50), @XML_Object NVARCHAR(MAX) AS
UPDATE [@GARROLIN_DISPATCH] SET
 PODDate = (SELECT json_extract(X.value, '$.PODDate') FROM json_each(XMLROWS(@XML_Object)) X WHERE json_extract(X.value, '$.DocKey') = DocKey),
 PODTime = (SELECT json_extract(X.value, '$.PODTime') FROM json_each(XMLROWS(@XML_Object)) X WHERE json_extract(X.value, '$.DocKey') = DocKey),
 PODRemark = (SELECT json_extract(X.value, '$.PODRemark') FROM json_each(XMLROWS(@XML_Object)) X WHERE json_extract(X.value, '$.DocKey') = DocKey)
WHERE DocKey IN (SELECT json_extract(value, '$.DocKey') FROM json_each(XMLROWS(@XML_Object)));
GO

-- Status of a sales order: SC delivered to shops, QC checked, CA returned, IN invoiced, AS cart assigned.
CREATE PROCEDURE GARROLIN_SP_Post_UpdateORDRStatus @SODocEntry INT, @STATUS NVARCHAR(10) AS
UPDATE ORDR SET U_STATUS = @STATUS WHERE DocEntry = @SODocEntry;
SELECT '-0000' AS ReturnCode, changes() || ' sales order(s) updated.' AS ReturnMsg;
GO

CREATE PROCEDURE GARROLIN_SP_Post_UpdateSalesOrderDetailsOfCartAssignment @RefId NVARCHAR(50), @XML_Object NVARCHAR(MAX) AS
UPDATE ORDR SET U_STATUS = 'AS' WHERE DocEntry IN (SELECT json_extract(value, '$.SalesOrderDocEntry') FROM json_each(XMLROWS(@XML_Object)));
SELECT '-0000' AS ReturnCode, changes() || ' sales order(s) assigned.' AS ReturnMsg;
GO

-- Sales order lines picked for shops, with their batches, before the deliveries are posted; removed afterwards.
CREATE PROCEDURE GARROLIN_SP_Post_SaveSO_Details @RefId NVARCHAR(50), @XML_Object NVARCHAR(MAX) AS
INSERT INTO [@GARROLIN_TEMP_DELIVERYPOST] (REFID, DOCENTRY, LINENUM, SHOP, CARDCODE, ITEMCODE, BATCHNO, QUANTITY)
 SELECT @RefId, json_extract(value, '$.DocEntry'), json_extract(value, '$.LineNum'), json_extract(value, '$.Shop'), json_extract(value, '$.CardCode'),
  json_extract(value, '$.ItemCode'), json_extract(value, '$.BatchNo'), json_extract(value, '$.Quantity') FROM json_each(XMLROWS(@XML_Object));
SELECT '-0000' AS ReturnCode, changes() || ' line(s) saved for delivery.' AS ReturnMsg;
GO

CREATE PROCEDURE GARROLIN_SP_Post_RemoveTempTableDetails @RefId NVARCHAR(50) AS
DELETE FROM [@GARROLIN_TEMP_DELIVERYPOST] WHERE REFID = @RefId;
GO

-- Batches chosen for the lines of a new sales order.
CREATE PROCEDURE GARROLIN_SP_Post_Sales_Order_SaveCartBatchItem @SODocEntry INT, @XML_Object NVARCHAR(MAX) AS
INSERT INTO [@GARROLIN_SO_BATCH] (SODocEntry, ItemCode, BatchNo, Quantity)
 SELECT @SODocEntry, json_extract(value, '$.ItemCode'), json_extract(value, '$.BatchNo'), json_extract(value, '$.BatchQuantity')
 FROM json_each(XMLROWS(@XML_Object)) WHERE IFNULL(json_extract(value, '$.BatchNo'), '') <> '';
SELECT '-0000' AS ReturnCode, changes() || ' batch(es) saved for the order.' AS ReturnMsg;
GO
