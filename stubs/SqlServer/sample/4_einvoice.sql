-- Sample company database DEMOCO: e-invoice settings and the two procedures the e-invoice and e-way bill
-- jobs run. The service addresses point at the e-invoice service stand-in on this machine.

CREATE TABLE [@GARROLIN_EINV_SETTING] (Code TEXT PRIMARY KEY, Url_Gen TEXT, Url_GET TEXT, Url_EWB TEXT, SubscriptionId TEXT,
 ReferenceNo TEXT, Location TEXT, SignedValue TEXT, ValueDetails TEXT, Gstin TEXT, LglNm TEXT, Addr1 TEXT, Loc TEXT, Pin TEXT, Stcd TEXT);
INSERT INTO [@GARROLIN_EINV_SETTING] VALUES ('1', 'http://127.0.0.1:18091/eicore/v1.03/Invoice', 'http://127.0.0.1:18091/eicore/v1.03/Invoice/irn/',
 'http://127.0.0.1:18091/eiewb/v1.03/ewaybill', 'DEMO-KEY', 'DEMOCO', 'Mumbai', 'N', 'Y', '27AAACD9999K1Z3', 'Demo Coatings Pvt Ltd',
 'MIDC Andheri East', 'Mumbai', '400093', '27');
GO

-- One row per line of the A/R invoice: the seller, buyer, document, line and total figures of the e-invoice,
-- the IRN already stored on the invoice (empty when none) and the service settings.
CREATE PROCEDURE GARROLIN_SP_EINVOICE_OINV @DocEntry INT AS
SELECT S.Url_Gen, S.Url_GET, S.SubscriptionId, S.ReferenceNo, S.Location, S.SignedValue, S.ValueDetails,
 IFNULL(X.FormNo, '') AS Irn, '1.1' AS Version, 'GST' AS TaxSch, 'B2B' AS SupTyp, 'N' AS RegRev, '' AS EcmGstin, 'N' AS IgstOnIntra,
 'INV' AS DocTyp, IFNULL(N.SeriesName || '/', '') || H.DocNum AS DocNo, strftime('%d/%m/%Y', H.DocDate) AS DocDt,
 S.Gstin AS SGstin, S.LglNm AS SLglNm, S.LglNm AS STrdNm, S.Addr1 AS SAddr1, '' AS SAddr2, S.Loc AS SLoc, S.Pin AS SPin, S.Stcd AS SStcd,
 'Maharashtra' AS SStname, '' AS SPh, '' AS SEm,
 A.GSTRegnNo AS BGstin, C.CardName AS BLglNm, C.CardName AS BTrdNm, A.Street AS BAddr1, '' AS BAddr2, A.City AS BLoc, A.ZipCode AS BPin,
 '27' AS BStcd, '27' AS BPos, C.Cellular AS BPh, '' AS BEm,
 '' AS DisTrdNm, '' AS DisAddr1, '' AS DisAddr2, '' AS DisLoc, '' AS DisPin, '' AS DisStcd,
 '' AS ShipGstin, '' AS ShipLglNm, '' AS ShipTrdNm, '' AS ShipAddr1, '' AS ShipAddr2, '' AS ShipLoc, '' AS ShipPin, '' AS ShipStcd,
 M.ItemName AS PrdDesc, 'N' AS IsServc, '3208' AS HsnCd, '' AS Barcde, '' AS BchNm, '' AS BchExpDt, '' AS BchWrDt,
 L.Quantity AS Qty, 0 AS FreeQty, 'NOS' AS Unit, L.Price AS UnitPrice, L.LineTotal AS TotAmt, 0 AS Discount, 0 AS PreTaxVal,
 L.LineTotal AS AssAmt, T.Rate AS GstRt, 0 AS IgstAmt, L.VatSum / 2 AS CgstAmt, L.VatSum / 2 AS SgstAmt, 0 AS CesRt, 0 AS CesAmt,
 0 AS CesNonAdvlAmt, 0 AS StateCesRt, 0 AS StateCesAmt, 0 AS StateCesNonAdvlAmt, 0 AS OthChrg, L.LineTotal + L.VatSum AS TotItemVal,
 '' AS OrdLineRef, '' AS OrgCntry, '' AS PrdSlNo,
 (SELECT SUM(LineTotal) FROM INV1 WHERE DocEntry = H.DocEntry) AS TotAssVal, (SELECT SUM(VatSum) / 2 FROM INV1 WHERE DocEntry = H.DocEntry) AS TotCgstVal,
 (SELECT SUM(VatSum) / 2 FROM INV1 WHERE DocEntry = H.DocEntry) AS TotSgstVal, 0 AS TotIgstVal, 0 AS TotCesVal, 0 AS TotStCesVal,
 0 AS TotDiscount, 0 AS TotOthChrg, 0 AS TotRndOffAmt, H.DocTotal AS TotInvval, 0 AS TotInvValFc,
 '' AS PayNm, '' AS PayAccDet, '' AS PayMode, '' AS PayFinInsBr, '' AS PayTerm, '' AS PayInstr, '' AS PayCrTrn, '' AS PayDirDr,
 '0' AS PayCrDay, '0' AS PayPaidAmt, '0' AS PayPaymtDue, '' AS RefInvRm, '' AS RefInvStDt, '' AS RefInvEndDt, '' AS InvNo, '' AS InvDt,
 '' AS OthRefNo, '' AS RecAdvRefr, '' AS RecAdvDt, '' AS TendRefr, '' AS ContrRefr, '' AS ExtRefr, '' AS ProjRefr, '' AS PORefr,
 '' AS PORefDt, '' AS Url, '' AS Docs, '' AS InfoDtls, '' AS ExpShipBNo, '' AS ExpShipBDt, '' AS ExpPort, '' AS ExpRefClm,
 '' AS ExpForCur, '' AS ExpCntCode, 0 AS ExpDuty, '' AS TransId, '' AS TransName, '' AS TransMode, '' AS Distance, '' AS TransDocNo,
 '' AS TransDocDt, '' AS VehNo, '' AS VehType
FROM OINV H
 INNER JOIN INV1 L ON L.DocEntry = H.DocEntry
 INNER JOIN OITM M ON M.ItemCode = L.ItemCode
 INNER JOIN OCRD C ON C.CardCode = H.CardCode
 LEFT JOIN CRD1 A ON A.CardCode = H.CardCode AND A.Address = IFNULL(H.PayToCode, C.BillToDef) AND A.AdresType = 'B'
 LEFT JOIN OSTC T ON T.Code = L.TaxCode
 LEFT JOIN NNM1 N ON N.Series = H.Series
 LEFT JOIN INV12 X ON X.DocEntry = H.DocEntry
 CROSS JOIN [@GARROLIN_EINV_SETTING] S
WHERE H.DocEntry = @DocEntry
ORDER BY L.LineNum;
GO

-- The e-way bill request for an A/R invoice that has an IRN: transport details and the service settings.
CREATE PROCEDURE GARROLIN_SP_IRN_EWAYBILL @DocEntry INT AS
SELECT S.Url_EWB AS Url, S.Url_GET, S.SubscriptionId, S.ReferenceNo, S.Gstin AS SGstin, S.Location, S.SignedValue,
 X.FormNo AS Irn, '27AAACT5555R1Z2' AS TransId, 'Shree Roadways' AS TransName, '1' AS TransMode, '' AS TransDocNo, '' AS TransDocDt,
 'MH01AB1234' AS VehNo, '350' AS Distance, 'R' AS VehType, 'N' AS ShipDisp, '' AS eAddr1, '' AS eAddr2, '' AS eLoc, '' AS ePin,
 '' AS eStcd, 'N' AS DispDtls, '' AS dNm, '' AS dAddr1, '' AS dAddr2, '' AS dLoc, '' AS dPin, '' AS dStcd
FROM OINV H
 INNER JOIN INV12 X ON X.DocEntry = H.DocEntry
 CROSS JOIN [@GARROLIN_EINV_SETTING] S
WHERE H.DocEntry = @DocEntry AND IFNULL(X.FormNo, '') <> '';
GO
