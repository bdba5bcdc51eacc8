-- Sample company database DEMOCO for the SQL Server stand-in: the company's tables and a few rows each.
-- Dates are text 'yyyy-MM-dd'. Documents, payments, pick lists, attachments, business partners, item prices
-- and user-defined objects are also written here by the SAP Business One DI API stand-in.

-- Branches, warehouses, posting periods and numbering series
CREATE TABLE OBPL (BPLId INTEGER PRIMARY KEY, BPLName TEXT, Disabled TEXT DEFAULT 'N');
INSERT INTO OBPL VALUES (1, 'Head Office', 'N'), (2, 'Pune Branch', 'N');
CREATE TABLE OWHS (WhsCode TEXT PRIMARY KEY, WhsName TEXT, BPLid INTEGER);
INSERT INTO OWHS VALUES ('WH01', 'Mumbai Stores', 1), ('WH02', 'Pune Stores', 2);
CREATE TABLE OFPR (Indicator TEXT, PeriodStat TEXT, F_RefDate TEXT, T_RefDate TEXT);
INSERT INTO OFPR VALUES ('DEMO', 'N', '2020-01-01', '2099-12-31');
CREATE TABLE NNM1 (Series INTEGER PRIMARY KEY, SeriesName TEXT, ObjectCode TEXT, Indicator TEXT, BPLId INTEGER, Locked TEXT DEFAULT 'N', DocSubType TEXT DEFAULT '--');
INSERT INTO NNM1 VALUES
 (1301, 'INV', '13', 'DEMO', 1, 'N', 'GA'), (1401, 'CN', '14', 'DEMO', 1, 'N', '--'), (1501, 'DL', '15', 'DEMO', 1, 'N', '--'),
 (1601, 'RT', '16', 'DEMO', 1, 'N', '--'), (1701, 'SO', '17', 'DEMO', 1, 'N', '--'), (1702, 'SOP', '17', 'DEMO', 2, 'N', '--'),
 (1801, 'PB', '18', 'DEMO', 1, 'N', '--'), (2401, 'RC', '24', 'DEMO', 1, 'N', '--'), (5901, 'GR', '59', 'DEMO', 1, 'N', '--'),
 (6001, 'GI', '60', 'DEMO', 1, 'N', '--'), (20301, 'DP', '203', 'DEMO', 1, 'N', '--'),
 (90001, 'CA', 'GARROLIN_UDO_DD_CARTASGH', 'DEMO', 1, 'N', '--'), (90002, 'SP', 'GARROLIN_UDO_DD_SHPKLSH', 'DEMO', 1, 'N', '--');

-- Items, stock, batches and prices
CREATE TABLE OITB (ItmsGrpCod INTEGER PRIMARY KEY, ItmsGrpNam TEXT);
INSERT INTO OITB VALUES (101, 'Paints'), (102, 'Primers'), (103, 'Advances');
CREATE TABLE OITM (ItemCode TEXT PRIMARY KEY, ItemName TEXT, ItmsGrpCod INTEGER, InvntryUom TEXT, ManBtchNum TEXT, U_THICKNESS TEXT, U_PACKSIZE TEXT);
INSERT INTO OITM VALUES
 ('FG0001', 'Paint White 1L', 101, 'NOS', 'Y', '1MM', '1L'), ('FG0002', 'Paint Red 1L', 101, 'NOS', 'Y', '1MM', '1L'),
 ('FG0003', 'Primer Grey 4L', 102, 'NOS', 'Y', '2MM', '4L'), ('ADV0000001', 'Advance from customer', 103, 'NOS', 'N', NULL, NULL);
CREATE TABLE OITW (ItemCode TEXT, WhsCode TEXT, OnHand REAL, IsCommited REAL DEFAULT 0);
INSERT INTO OITW VALUES ('FG0001', 'WH01', 100, 0), ('FG0002', 'WH01', 5, 0), ('FG0003', 'WH01', 40, 0), ('FG0001', 'WH02', 30, 0);
CREATE TABLE OIBT (ItemCode TEXT, BatchNum TEXT, WhsCode TEXT, Quantity REAL, ExpDate TEXT);
INSERT INTO OIBT VALUES ('FG0001', 'B-W-001', 'WH01', 60, '2027-06-30'), ('FG0001', 'B-W-002', 'WH01', 40, '2027-09-30'),
 ('FG0002', 'B-R-001', 'WH01', 5, '2027-06-30'), ('FG0003', 'B-P-001', 'WH01', 40, '2027-12-31');
CREATE TABLE OPLN (ListNum INTEGER PRIMARY KEY, ListName TEXT);
INSERT INTO OPLN VALUES (1, 'Base Price'), (2, 'Dealer Price');
CREATE TABLE ITM1 (ItemCode TEXT, PriceList INTEGER, Price REAL, Currency TEXT DEFAULT 'INR', U_NEWPRICE REAL, U_EFFDATE TEXT, U_REMARK TEXT, U_APPROVAL TEXT);
INSERT INTO ITM1 (ItemCode, PriceList, Price) VALUES ('FG0001', 1, 250), ('FG0001', 2, 230), ('FG0002', 1, 260), ('FG0002', 2, 240),
 ('FG0003', 1, 900), ('FG0003', 2, 850), ('ADV0000001', 1, 0), ('ADV0000001', 2, 0);
CREATE TABLE OSTC (Code TEXT PRIMARY KEY, Name TEXT, Rate REAL);
INSERT INTO OSTC VALUES ('GST18', 'GST 18%', 18), ('GST12', 'GST 12%', 12), ('IGST18', 'IGST 18%', 18);

-- Business partners
CREATE TABLE OCRG (GroupCode INTEGER PRIMARY KEY, GroupName TEXT, GroupType TEXT);
INSERT INTO OCRG VALUES (100, 'Dealers', 'C'), (101, 'Retail', 'C'), (102, 'Suppliers', 'S');
CREATE TABLE OSLP (SlpCode INTEGER PRIMARY KEY, SlpName TEXT);
INSERT INTO OSLP VALUES (1, 'Ravi Kulkarni'), (2, 'Anita Desai');
CREATE TABLE OCTG (GroupNum INTEGER PRIMARY KEY, PymntGroup TEXT);
INSERT INTO OCTG VALUES (1, 'Immediate'), (2, 'Net 30');
CREATE TABLE OSHP (TrnspCode INTEGER PRIMARY KEY, TrnspName TEXT);
INSERT INTO OSHP VALUES (1, 'By Road'), (2, 'By Courier');
CREATE TABLE OCRD (CardCode TEXT PRIMARY KEY, CardName TEXT, CardType TEXT, GroupCode INTEGER, BPLId INTEGER, Cellular TEXT,
 SlpCode INTEGER, GroupNum INTEGER, CreditLine REAL, ShipToDef TEXT, BillToDef TEXT, U_ROOT TEXT, U_AREA TEXT);
INSERT INTO OCRD VALUES
 ('C0001', 'Sharma Traders', 'C', 100, 1, '9820000001', 1, 2, 500000, 'SHIP-MAIN', 'BILL-MAIN', 'R1', 'Andheri'),
 ('C0002', 'Patil Paints', 'C', 100, 2, '9820000002', 2, 1, 200000, 'SHIP-MAIN', 'BILL-MAIN', 'R2', 'Kothrud'),
 ('C0003', 'Mehta Hardware', 'C', 101, 1, '9820000003', 1, 1, 100000, 'SHIP-MAIN', 'BILL-MAIN', 'R1', 'Dadar'),
 ('V0001', 'Colour Chem Supplies', 'S', 102, 1, '9820000009', NULL, 2, 0, NULL, NULL, NULL, NULL);
CREATE TABLE CRD1 (CardCode TEXT, LineNum INTEGER, Address TEXT, AdresType TEXT, Address2 TEXT, Address3 TEXT, Street TEXT, StreetNo TEXT,
 City TEXT, Block TEXT, TaxOffice TEXT, County TEXT, ZipCode TEXT, Country TEXT, State TEXT, Building TEXT, GlblLocNum TEXT, GSTRegnNo TEXT, GSTType INTEGER);
INSERT INTO CRD1 (CardCode, LineNum, Address, AdresType, Street, City, ZipCode, Country, State, GSTRegnNo) VALUES
 ('C0001', 0, 'SHIP-MAIN', 'S', 'Link Road', 'Mumbai', '400053', 'IN', 'MH', '27AAACS1111A1Z5'),
 ('C0001', 1, 'BILL-MAIN', 'B', 'Link Road', 'Mumbai', '400053', 'IN', 'MH', '27AAACS1111A1Z5'),
 ('C0002', 0, 'SHIP-MAIN', 'S', 'Karve Road', 'Pune', '411038', 'IN', 'MH', '27AAACP2222B1Z6'),
 ('C0002', 1, 'BILL-MAIN', 'B', 'Karve Road', 'Pune', '411038', 'IN', 'MH', '27AAACP2222B1Z6'),
 ('C0003', 0, 'SHIP-MAIN', 'S', 'Ranade Road', 'Mumbai', '400028', 'IN', 'MH', NULL),
 ('C0003', 1, 'BILL-MAIN', 'B', 'Ranade Road', 'Mumbai', '400028', 'IN', 'MH', NULL);
CREATE TABLE OCPR (CntctCode INTEGER PRIMARY KEY, CardCode TEXT, Name TEXT);
INSERT INTO OCPR VALUES (1, 'C0001', 'Amit Sharma'), (2, 'C0002', 'Sunil Patil'), (3, 'C0003', 'Kiran Mehta');
CREATE TABLE OCRY (Code TEXT PRIMARY KEY, Name TEXT);
INSERT INTO OCRY VALUES ('IN', 'India'), ('AE', 'United Arab Emirates');
CREATE TABLE OCST (Code TEXT, Country TEXT, Name TEXT);
INSERT INTO OCST VALUES ('MH', 'IN', 'Maharashtra'), ('GJ', 'IN', 'Gujarat'), ('DU', 'AE', 'Dubai');

-- Marketing and inventory documents: one header and one line layout for every type.
CREATE TABLE OINV (DocEntry INTEGER PRIMARY KEY, DocNum INTEGER, ObjType INTEGER, Series INTEGER, CardCode TEXT, DocDate TEXT,
 DocDueDate TEXT, TaxDate TEXT, BPLId INTEGER, NumAtCard TEXT, Comments TEXT, DocCur TEXT, SlpCode INTEGER, CntctCode INTEGER,
 GroupNum INTEGER, ShipToCode TEXT, PayToCode TEXT, TrnspCode INTEGER, AtcEntry INTEGER, Ref2 TEXT, DocSubType INTEGER,
 DpmType INTEGER, DocTotal REAL, DocStatus TEXT DEFAULT 'O', U_Destination TEXT, U_TmsOfDl TEXT, U_TmsDtl TEXT, U_TRANSNAME TEXT,
 U_TRANSMD TEXT, U_ORD_CRTD TEXT, U_PAYTYPE TEXT, U_BANKCODE TEXT, U_ACNUMBER TEXT, U_CUSTBANK TEXT, U_USERCODE TEXT,
 U_STATUS TEXT, U_QRCODE TEXT, U_LDYN TEXT, U_ACKNO TEXT, U_ACKDT TEXT, U_WAYBILNO TEXT, U_WAYBILDT TEXT, U_WAYBILVT TEXT);
CREATE TABLE INV1 (DocEntry INTEGER, LineNum INTEGER, ItemCode TEXT, WhsCode TEXT, Quantity REAL, Price REAL, DiscPrcnt REAL,
 LineTotal REAL, TaxCode TEXT, VatSum REAL, BaseType INTEGER, BaseEntry INTEGER, BaseLine INTEGER, LineStatus TEXT DEFAULT 'O',
 U_SCHEME TEXT, U_PACKSIZE TEXT, U_REMARK TEXT, U_STATUS TEXT);
CREATE TABLE ORIN AS SELECT * FROM OINV WHERE 0;  CREATE TABLE RIN1 AS SELECT * FROM INV1 WHERE 0;
CREATE TABLE ODLN AS SELECT * FROM OINV WHERE 0;  CREATE TABLE DLN1 AS SELECT * FROM INV1 WHERE 0;
CREATE TABLE ORDN AS SELECT * FROM OINV WHERE 0;  CREATE TABLE RDN1 AS SELECT * FROM INV1 WHERE 0;
CREATE TABLE ORDR AS SELECT * FROM OINV WHERE 0;  CREATE TABLE RDR1 AS SELECT * FROM INV1 WHERE 0;
CREATE TABLE OPCH AS SELECT * FROM OINV WHERE 0;  CREATE TABLE PCH1 AS SELECT * FROM INV1 WHERE 0;
CREATE TABLE OPDN AS SELECT * FROM OINV WHERE 0;  CREATE TABLE PDN1 AS SELECT * FROM INV1 WHERE 0;
CREATE TABLE OIGN AS SELECT * FROM OINV WHERE 0;  CREATE TABLE IGN1 AS SELECT * FROM INV1 WHERE 0;
CREATE TABLE OIGE AS SELECT * FROM OINV WHERE 0;  CREATE TABLE IGE1 AS SELECT * FROM INV1 WHERE 0;
CREATE TABLE ODPI AS SELECT * FROM OINV WHERE 0;  CREATE TABLE DPI1 AS SELECT * FROM INV1 WHERE 0;
CREATE TABLE ORRR AS SELECT * FROM OINV WHERE 0;  CREATE TABLE RRR1 AS SELECT * FROM INV1 WHERE 0;
-- Down payments drawn by an invoice, batches of document lines, and the invoice's tax extension.
CREATE TABLE INV9 (DocEntry INTEGER, LineNum INTEGER, BaseAbs INTEGER, DrawnSum REAL);
CREATE TABLE IBT1 (ItemCode TEXT, BatchNum TEXT, WhsCode TEXT, BaseType INTEGER, BaseEntry INTEGER, BaseLinNum INTEGER, Quantity REAL);
CREATE TABLE INV12 (DocEntry INTEGER PRIMARY KEY, FormNo TEXT);

-- Sample documents of C0001: a sales order, its two deliveries, an A/R invoice, a return request and a down payment invoice.
INSERT INTO ORDR (DocEntry, DocNum, ObjType, Series, CardCode, DocDate, DocDueDate, TaxDate, BPLId, DocCur, DocTotal, U_STATUS) VALUES
 (1, 1, 17, 1701, 'C0001', '2026-11-02', '2026-11-10', '2026-11-02', 1, 'INR', 5900, 'O');
INSERT INTO RDR1 (DocEntry, LineNum, ItemCode, WhsCode, Quantity, Price, LineTotal, TaxCode, VatSum) VALUES
 (1, 0, 'FG0001', 'WH01', 10, 250, 2500, 'GST18', 450), (1, 1, 'FG0003', 'WH01', 2, 900, 1800, 'GST18', 324);
INSERT INTO ODLN (DocEntry, DocNum, ObjType, Series, CardCode, DocDate, DocDueDate, TaxDate, BPLId, DocCur, DocTotal) VALUES
 (1, 1, 15, 1501, 'C0001', '2026-11-05', '2026-11-05', '2026-11-05', 1, 'INR', 2950),
 (2, 2, 15, 1501, 'C0001', '2026-11-06', '2026-11-06', '2026-11-06', 1, 'INR', 2124);
INSERT INTO DLN1 (DocEntry, LineNum, ItemCode, WhsCode, Quantity, Price, LineTotal, TaxCode, VatSum, BaseType, BaseEntry, BaseLine) VALUES
 (1, 0, 'FG0001', 'WH01', 10, 250, 2500, 'GST18', 450, 17, 1, 0), (2, 0, 'FG0003', 'WH01', 2, 900, 1800, 'GST18', 324, 17, 1, 1);
INSERT INTO IBT1 VALUES ('FG0001', 'B-W-001', 'WH01', 15, 1, 0, 10), ('FG0003', 'B-P-001', 'WH01', 15, 2, 0, 2), ('FG0001', 'B-W-001', 'WH01', 13, 1, 0, 10);
INSERT INTO OINV (DocEntry, DocNum, ObjType, Series, CardCode, DocDate, DocDueDate, TaxDate, BPLId, NumAtCard, DocCur, SlpCode, GroupNum, DocTotal) VALUES
 (1, 1, 13, 1301, 'C0001', '2026-11-06', '2026-12-06', '2026-11-06', 1, 'PO-778', 'INR', 1, 2, 2950);
INSERT INTO INV1 (DocEntry, LineNum, ItemCode, WhsCode, Quantity, Price, LineTotal, TaxCode, VatSum) VALUES
 (1, 0, 'FG0001', 'WH01', 10, 250, 2500, 'GST18', 450);
INSERT INTO INV12 VALUES (1, NULL);
INSERT INTO ORRR (DocEntry, DocNum, ObjType, Series, CardCode, DocDate, DocDueDate, TaxDate, BPLId, DocCur, DocTotal) VALUES
 (1, 1, 234000031, NULL, 'C0001', '2026-11-20', '2026-11-20', '2026-11-20', 1, 'INR', 590);
INSERT INTO RRR1 (DocEntry, LineNum, ItemCode, WhsCode, Quantity, Price, LineTotal, TaxCode, VatSum, BaseType, BaseEntry, BaseLine) VALUES
 (1, 0, 'FG0001', 'WH01', 2, 250, 500, 'GST18', 90, 13, 1, 0);
INSERT INTO ODPI (DocEntry, DocNum, ObjType, Series, CardCode, DocDate, DocDueDate, TaxDate, BPLId, DocCur, DpmType, DocTotal) VALUES
 (1, 1, 203, 20301, 'C0001', '2026-10-15', '2026-10-15', '2026-10-15', 1, 'INR', 1, 1000);
INSERT INTO DPI1 (DocEntry, LineNum, ItemCode, WhsCode, Quantity, Price, LineTotal) VALUES (1, 0, 'ADV0000001', 'WH01', 1, 1000, 1000);

-- Incoming payments, pick lists and attachments
CREATE TABLE ORCT (DocEntry INTEGER PRIMARY KEY, DocNum INTEGER, CardCode TEXT, BPLId INTEGER, Series INTEGER, CashSum REAL, DocDate TEXT);
CREATE TABLE RCT2 (DocNum INTEGER, InvoiceId INTEGER, DocEntry INTEGER, InvType INTEGER, SumApplied REAL);
CREATE TABLE OPKL (AbsEntry INTEGER PRIMARY KEY, PickDate TEXT, Remarks TEXT);
CREATE TABLE PKL1 (AbsEntry INTEGER, PickEntry INTEGER, BaseObject TEXT, OrderEntry INTEGER, OrderLine INTEGER, RelQtty REAL);
CREATE TABLE ATC1 (AbsEntry INTEGER, Line INTEGER, srcPath TEXT, FileName TEXT, FileExt TEXT, FreeText TEXT, Override TEXT, U_ATCHTYPE TEXT);

-- User-defined objects: Code, table (without @) and TYPE (1 master data, 3 document).
CREATE TABLE OUDO (Code TEXT PRIMARY KEY, TableName TEXT, TYPE INTEGER);
INSERT INTO OUDO VALUES ('GARROLIN_UDO_DD_CARTASGH', 'GARROLIN_DD_CARTASGH', 3), ('GARROLIN_UDO_DD_SHPKLSH', 'GARROLIN_DD_SHPKLSH', 3),
 ('GARROLIN_UDO_DD_APRVH', 'GARROLIN_DD_APRVH', 3), ('GARROLIN_UDO_MD_ROLEMSTR', 'GARROLIN_MD_ROLEMSTR', 1);
CREATE TABLE [@GARROLIN_DD_CARTASGH] (DocEntry INTEGER PRIMARY KEY, DocNum INTEGER, Series INTEGER, Remark TEXT);
CREATE TABLE [@GARROLIN_DR_CARTASGD] (DocEntry INTEGER, LineId INTEGER, U_SODocEntry INTEGER, U_SONo TEXT, U_SODate TEXT, U_CRDCODE TEXT,
 U_CRDNAME TEXT, U_TREYCOL TEXT, U_TREYNO TEXT, U_REMARK TEXT, U_BPLID INTEGER, U_LINESTTS TEXT);
CREATE TABLE [@GARROLIN_DD_SHPKLSH] (DocEntry INTEGER PRIMARY KEY, DocNum INTEGER, Series INTEGER, U_Date TEXT, Remark TEXT, U_ACTIONTYP TEXT);
CREATE TABLE [@GARROLIN_DR_SHPKLSTD] (DocEntry INTEGER, LineId INTEGER, U_SODocEntry INTEGER, U_SONo TEXT, U_LineId INTEGER, U_TRAY TEXT,
 U_SHOP TEXT, U_ITEMCODE TEXT, U_ITEMNAME TEXT, U_UOM TEXT, U_QUANTITY REAL, U_SELBATCH TEXT, U_EXPDATE TEXT, U_REMARK TEXT);
CREATE TABLE [@GARROLIN_DD_APRVH] (DocEntry INTEGER PRIMARY KEY, DocNum INTEGER, U_CARDCODE TEXT, U_APRVSTTS TEXT, U_TEMPCODE TEXT,
 U_CURSTAGE INTEGER, U_ORIGUID TEXT, U_ORIGEMID TEXT, U_DRFKEY TEXT, U_DRFOBJCODE TEXT, U_DOCENTRY TEXT, U_OBJCODE TEXT);
CREATE TABLE [@GARROLIN_DR_APRVD] (DocEntry INTEGER, LineId INTEGER, U_TEMPCODE TEXT, U_STAGEID INTEGER, U_APRVUID TEXT, U_APRVEID TEXT, U_APRVSTTS TEXT);
CREATE TABLE [@GARROLIN_MD_ROLEMSTR] (Code TEXT PRIMARY KEY, Name TEXT);
INSERT INTO [@GARROLIN_MD_ROLEMSTR] VALUES ('ADMIN', 'Administrator'), ('DEALER', 'Dealer');
CREATE TABLE [@GARROLIN_MR_ROLEDTLS] (Code TEXT, LineId INTEGER, U_FORMCODE TEXT, U_FORMNAME TEXT, U_AUTHTYPE TEXT);
INSERT INTO [@GARROLIN_MR_ROLEDTLS] VALUES ('DEALER', 1, 'SO', 'Sales Order', 'F'), ('DEALER', 2, 'RPT', 'Reports', 'R');

-- Portal users, approval templates and the company setting
CREATE TABLE [@GARROLIN_MD_USRMSTR] (Code TEXT PRIMARY KEY, Name TEXT, U_PASSWORD TEXT, U_CARDCODE TEXT, U_EMPLCODE TEXT, U_ROLE TEXT,
 U_BRANCH INTEGER, U_ACTIVE TEXT DEFAULT 'Y');
INSERT INTO [@GARROLIN_MD_USRMSTR] VALUES
 ('dealer1', 'Sharma Traders', 'dealer1pw', 'C0001', 'E101', 'DEALER', 1, 'Y'),
 ('dealer2', 'Patil Paints', 'dealer2pw', 'C0002', 'E102', 'DEALER', 2, 'Y'),
 ('admin', 'Portal Administrator', 'adminpw', '', 'E001', 'ADMIN', 1, 'Y'),
 ('approver', 'Price Approver', 'approverpw', '', 'E002', 'ADMIN', 1, 'Y');
CREATE TABLE [@GARROLIN_MD_APRVTMP] (Code TEXT PRIMARY KEY, Name TEXT, U_ACTIVE TEXT, U_ObjCode TEXT);
INSERT INTO [@GARROLIN_MD_APRVTMP] VALUES ('PLAPR', 'Price list change', 'Y', '4'), ('SOAPR', 'Sales order', 'Y', '17');
CREATE TABLE [@GARROLIN_MR_ORGINTOR] (Code TEXT, LineId INTEGER, U_USERID TEXT);
INSERT INTO [@GARROLIN_MR_ORGINTOR] VALUES ('PLAPR', 1, 'admin'), ('SOAPR', 1, 'admin');
CREATE TABLE [@GARROLIN_MR_APRVER] (Code TEXT, LineId INTEGER, U_STAGE TEXT, U_USERID TEXT);
INSERT INTO [@GARROLIN_MR_APRVER] VALUES ('PLAPR', 1, '1', 'approver'), ('SOAPR', 1, '1', 'admin');
CREATE TABLE [@GARROLIN_MD_CMPSET] (Code TEXT PRIMARY KEY, U_COMP TEXT);
INSERT INTO [@GARROLIN_MD_CMPSET] VALUES ('1', 'DEMO');

-- Portal working tables: carts, batches picked, stock-conversion carts, delivery postings, sessions,
-- dispatch and proof of delivery, users' branches and the menu.
CREATE TABLE [@GARROLIN_TEMP_CART] (RefId TEXT, UserId TEXT, ItemCode TEXT, Quantity REAL, BaseDocEntry INTEGER, BaseLineId INTEGER, BaseObjectCode TEXT);
CREATE TABLE [@GARROLIN_TEMP_BATCH] (RefId TEXT, DocEntry TEXT, LineNum TEXT, ItemCode TEXT, BatchNo TEXT, Quantity REAL);
CREATE TABLE [@GARROLIN_TEMP_STOCKCONV] (RefId TEXT, ItemCode TEXT, Type TEXT);
CREATE TABLE [@GARROLIN_TEMP_DELIVERYPOST] (REFID TEXT, DOCENTRY INTEGER, LINENUM INTEGER, SHOP TEXT, CARDCODE TEXT, ITEMCODE TEXT, BATCHNO TEXT, QUANTITY REAL);
CREATE TABLE [@GARROLIN_TEMP_SESSION] (UserId TEXT PRIMARY KEY, LoginTime TEXT);
CREATE TABLE [@GARROLIN_DISPATCH] (DocKey INTEGER PRIMARY KEY, SODocEntry INTEGER, ScheduleTime TEXT, PickupTime TEXT, Transport TEXT,
 VehicleNo TEXT, Rider TEXT, Contact TEXT, PODDate TEXT, PODTime TEXT, PODRemark TEXT);
CREATE TABLE [@GARROLIN_MR_USRBRNCH] (Code TEXT, LineId INTEGER, U_BPLID INTEGER);
INSERT INTO [@GARROLIN_MR_USRBRNCH] VALUES ('dealer1', 1, 1), ('dealer2', 1, 2), ('admin', 1, 1), ('admin', 2, 2);
CREATE TABLE [@GARROLIN_MD_MENU] (Code TEXT PRIMARY KEY, Name TEXT);
INSERT INTO [@GARROLIN_MD_MENU] VALUES ('SO', 'Sales Order'), ('INV', 'A/R Invoice'), ('RPT', 'Reports'), ('PL', 'Price List'), ('USR', 'User Master');
GO

-- The caller's card code when the user and password match an active user; the login is kept as an active session.
CREATE PROCEDURE GARROLIN_SP_Authenticate @UserId NVARCHAR(50), @Password NVARCHAR(100) AS
INSERT OR REPLACE INTO [@GARROLIN_TEMP_SESSION] (UserId, LoginTime)
 SELECT Code, GETDATE() FROM [@GARROLIN_MD_USRMSTR] WHERE Code = @UserId AND U_PASSWORD = @Password AND U_ACTIVE = 'Y';
SELECT U_CARDCODE AS CardCode, Name AS UserName, U_ROLE AS RoleCode, U_BRANCH AS Branch
 FROM [@GARROLIN_MD_USRMSTR] WHERE Code = @UserId AND U_PASSWORD = @Password AND U_ACTIVE = 'Y';
GO
