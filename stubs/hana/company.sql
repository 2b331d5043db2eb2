-- Stands in for: the SAP Business One company database of a small demo company, schema SBODEMO
-- on the HANA server. It holds only the tables and columns the add-on (sydalin) reads on its
-- HANA branch, in the SQL it hands to DataTable.ExecuteQuery and in its SQL Server branch, with a
-- few rows: customers and vendors with contact persons and e-mail addresses, linked sales and
-- purchase documents, journal entries with projects, service calls, users.
-- Loaded by the HANA stand-in's start script (stubs/hana/start.sh) as MariaDB's root, under the
-- server options of server.cnf (ANSI_QUOTES: "..." names a table or column). Safe to run again:
-- the schema is dropped and made anew (the add-on writes nothing into it).
DROP DATABASE IF EXISTS "SBODEMO";
CREATE DATABASE "SBODEMO" CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
USE "SBODEMO";

-- Company settings: date format code (1 = dd/MM/yyyy) and separator.
CREATE TABLE "OADM" ("DateFormat" VARCHAR(1), "DateSep" VARCHAR(1));
INSERT INTO "OADM" VALUES ('1', '/');

CREATE TABLE "OUSR" ("USERID" INT PRIMARY KEY, "USER_CODE" VARCHAR(25) NOT NULL);
INSERT INTO "OUSR" VALUES (1, 'manager'), (2, 'dana'), (3, 'avi');

-- Business partners (CardType C customer, S vendor) and their contact persons.
CREATE TABLE "OCRD" ("DocEntry" INT PRIMARY KEY, "CardCode" VARCHAR(15) NOT NULL UNIQUE,
  "CardName" VARCHAR(100), "CardType" VARCHAR(1), "Address" VARCHAR(100), "Phone1" VARCHAR(20),
  "E_Mail" VARCHAR(100), "CreateDate" DATE, "UserSign" INT);
INSERT INTO "OCRD" VALUES
 (1, 'C20000', 'Cohen Building Ltd', 'C', '12 Herzl St, Tel Aviv', '03-5551234', 'office@cohen-building.example', '2024-01-03', 1),
 (2, 'C30000', 'Levi Trading', 'C', '5 Jaffa Rd, Jerusalem', '02-5557788', 'info@levi-trading.example', '2024-01-10', 1),
 (3, 'C40000', 'מזרחי מזון בע"מ', 'C', 'רחוב הנמל 3, חיפה', '04-5553344', 'orders@mizrahi-food.example', '2024-02-01', 2),
 (4, 'V10000', 'Office Supplies Ltd', 'S', '8 Industry St, Petah Tikva', '03-5559000', 'sales@office-supplies.example', '2024-01-05', 1),
 (5, 'V20000', 'Tech Parts Inc', 'S', '40 Hi-Tech Park, Haifa', '04-5552100', 'billing@techparts.example', '2024-01-20', 3);

CREATE TABLE "OCPR" ("CntctCode" INT PRIMARY KEY, "CardCode" VARCHAR(15) NOT NULL,
  "Name" VARCHAR(50), "E_MailL" VARCHAR(100), "Position" VARCHAR(90), "Cellolar" VARCHAR(50));
INSERT INTO "OCPR" VALUES
 (1, 'C20000', 'Moshe Cohen', 'moshe@cohen-building.example', 'CEO', '050-1111111'),
 (2, 'C20000', 'Rina Cohen', 'rina@cohen-building.example', 'Accountant', '050-2222222'),
 (3, 'C30000', 'David Levi', 'david@levi-trading.example', 'Purchasing', '052-3333333'),
 (4, 'C40000', 'יוסי מזרחי', 'yossi@mizrahi-food.example', 'מנהל', '054-4444444'),
 (5, 'V10000', 'Sara Katz', 'sara@office-supplies.example', 'Sales', '053-5555555'),
 (6, 'V20000', 'Tom Green', 'tom@techparts.example', 'Billing', '058-6666666');

CREATE TABLE "OITM" ("DocEntry" INT PRIMARY KEY, "ItemCode" VARCHAR(50) NOT NULL UNIQUE,
  "ItemName" VARCHAR(100), "UpdateDate" DATE, "UserSign" INT);
INSERT INTO "OITM" VALUES (1, 'A001', 'Office desk', '2024-01-04', 1),
 (2, 'A002', 'Office chair', '2024-01-04', 1), (3, 'S001', 'Installation', '2024-02-11', 2);

CREATE TABLE "OSLP" ("SlpCode" INT PRIMARY KEY, "SlpName" VARCHAR(155));
INSERT INTO "OSLP" VALUES (-1, '-No Sales Employee-'), (1, 'Dana Levi'), (2, 'Avi Cohen');
CREATE TABLE "OSHP" ("TrnspCode" INT PRIMARY KEY, "TrnspName" VARCHAR(40));
INSERT INTO "OSHP" VALUES (1, 'Courier'), (2, 'Customer pickup');

-- Marketing documents: every header table has the shape of OINV, every line table that of INV1.
-- BaseType/TargetType are object types (13 A/R invoice, 14 A/R credit memo, 15 delivery,
-- 17 sales order, 18 A/P invoice, 19 A/P credit memo, 20 goods receipt PO, 22 purchase order,
-- 23 sales quotation); BaseEntry/TrgetEntry the linked DocEntry, BaseRef its DocNum.
CREATE TABLE "OINV" ("DocEntry" INT PRIMARY KEY, "DocNum" INT NOT NULL, "DocDate" DATE,
  "DocStatus" VARCHAR(1) DEFAULT 'O', "CardCode" VARCHAR(15), "CardName" VARCHAR(100),
  "NumAtCard" VARCHAR(100), "Comments" VARCHAR(254), "Address" VARCHAR(254),
  "SlpCode" INT DEFAULT -1, "TrnspCode" INT DEFAULT -1, "UserSign" INT,
  "IsICT" VARCHAR(1) DEFAULT 'N', "isIns" VARCHAR(1) DEFAULT 'N', "draftKey" INT);
CREATE TABLE "INV1" ("DocEntry" INT NOT NULL, "LineNum" INT NOT NULL, "BaseType" INT DEFAULT -1,
  "BaseEntry" INT, "BaseRef" VARCHAR(16), "TrgetEntry" INT, "TargetType" INT DEFAULT -1,
  "Project" VARCHAR(20), PRIMARY KEY ("DocEntry", "LineNum"));
CREATE TABLE "ORDR" LIKE "OINV"; CREATE TABLE "RDR1" LIKE "INV1";
CREATE TABLE "ODLN" LIKE "OINV"; CREATE TABLE "DLN1" LIKE "INV1";
CREATE TABLE "ORIN" LIKE "OINV"; CREATE TABLE "RIN1" LIKE "INV1";
CREATE TABLE "ORDN" LIKE "OINV"; CREATE TABLE "RDN1" LIKE "INV1";
CREATE TABLE "OQUT" LIKE "OINV"; CREATE TABLE "QUT1" LIKE "INV1";
CREATE TABLE "OPOR" LIKE "OINV"; CREATE TABLE "POR1" LIKE "INV1";
CREATE TABLE "OPDN" LIKE "OINV"; CREATE TABLE "PDN1" LIKE "INV1";
CREATE TABLE "OPCH" LIKE "OINV"; CREATE TABLE "PCH1" LIKE "INV1";
CREATE TABLE "ORPC" LIKE "OINV"; CREATE TABLE "RPC1" LIKE "INV1";
CREATE TABLE "ORPD" LIKE "OINV"; CREATE TABLE "RPD1" LIKE "INV1";
CREATE TABLE "OPQT" LIKE "OINV"; CREATE TABLE "ODPO" LIKE "OINV";
CREATE TABLE "ODRF" LIKE "OINV"; CREATE TABLE "OIGN" LIKE "OINV";
CREATE TABLE "OIGE" LIKE "OINV"; CREATE TABLE "OWTR" LIKE "OINV";
ALTER TABLE "OWTR" ADD "Filler" VARCHAR(8);

-- Sales: quotation 5001 -> order 1001 -> delivery 2001 -> invoice 3001 -> credit memo 4001;
-- order 1002 -> delivery 2002 -> invoice 3002; invoice 3003 alone; 3004 invoice + payment.
INSERT INTO "OQUT" VALUES (1, 5001, '2024-03-01', 'C', 'C20000', 'Cohen Building Ltd', 'RFQ-77', 'Desks for the new floor', '12 Herzl St, Tel Aviv', 1, -1, 1, 'N', 'N', NULL);
INSERT INTO "QUT1" VALUES (1, 0, -1, NULL, NULL, 1, 17, '1001/24');
INSERT INTO "ORDR" VALUES
 (1, 1001, '2024-03-05', 'C', 'C20000', 'Cohen Building Ltd', 'PO-4410', 'Desks for the new floor', '12 Herzl St, Tel Aviv', 1, 1, 1, 'N', 'N', NULL),
 (2, 1002, '2024-03-12', 'C', 'C30000', 'Levi Trading', 'LT-88', 'Chairs', '5 Jaffa Rd, Jerusalem', 2, 2, 2, 'N', 'N', NULL);
INSERT INTO "RDR1" VALUES (1, 0, 23, 1, '5001', 1, 15, '1001/24'), (2, 0, -1, NULL, NULL, 2, 15, '1002/24');
INSERT INTO "ODLN" VALUES
 (1, 2001, '2024-03-10', 'C', 'C20000', 'Cohen Building Ltd', 'PO-4410', 'Delivered to site', '12 Herzl St, Tel Aviv', 1, 1, 1, 'N', 'N', NULL),
 (2, 2002, '2024-03-15', 'C', 'C30000', 'Levi Trading', 'LT-88', NULL, '5 Jaffa Rd, Jerusalem', 2, 2, 2, 'N', 'N', NULL);
INSERT INTO "DLN1" VALUES (1, 0, 17, 1, '1001', 1, 13, '1001/24'), (2, 0, 17, 2, '1002', 2, 13, '1002/24');
INSERT INTO "OINV" VALUES
 (1, 3001, '2024-03-20', 'C', 'C20000', 'Cohen Building Ltd', 'PO-4410', 'Based on delivery 2001', '12 Herzl St, Tel Aviv', 1, 1, 1, 'N', 'N', NULL),
 (2, 3002, '2024-03-25', 'O', 'C30000', 'Levi Trading', 'LT-88', 'Based on delivery 2002', '5 Jaffa Rd, Jerusalem', 2, 2, 2, 'N', 'N', NULL),
 (3, 3003, '2024-04-02', 'O', 'C40000', 'מזרחי מזון בע"מ', 'MZ-301', 'התקנה', 'רחוב הנמל 3, חיפה', -1, -1, 3, 'N', 'N', 1),
 (4, 3004, '2024-04-08', 'C', 'C30000', 'Levi Trading', 'LT-95', 'Paid at the counter', '5 Jaffa Rd, Jerusalem', 2, 2, 1, 'Y', 'N', NULL);
INSERT INTO "INV1" VALUES (1, 0, 15, 1, '2001', 1, 14, '1001/24'), (2, 0, 15, 2, '2002', NULL, -1, '1002/24'),
 (3, 0, -1, NULL, NULL, NULL, -1, '1003/24'), (4, 0, -1, NULL, NULL, NULL, -1, '1002/24');
INSERT INTO "ORIN" VALUES (1, 4001, '2024-04-05', 'O', 'C20000', 'Cohen Building Ltd', 'PO-4410', 'One desk returned', '12 Herzl St, Tel Aviv', 1, -1, 1, 'N', 'N', NULL);
INSERT INTO "RIN1" VALUES (1, 0, 13, 1, '3001', NULL, -1, '1001/24');
INSERT INTO "ODRF" VALUES (1, 1, '2024-04-01', 'O', 'C40000', 'מזרחי מזון בע"מ', 'MZ-301', 'Draft of invoice 3003', 'רחוב הנמל 3, חיפה', -1, -1, 3, 'N', 'N', NULL);

-- Purchasing: order 6001 -> goods receipt 7001 -> A/P invoice 8001 -> A/P credit memo 9001;
-- A/P invoice 8002 alone.
INSERT INTO "OPOR" VALUES (1, 6001, '2024-02-20', 'C', 'V10000', 'Office Supplies Ltd', 'Q-2024-17', 'Desks and chairs', '8 Industry St, Petah Tikva', -1, 1, 1, 'N', 'N', NULL);
INSERT INTO "POR1" VALUES (1, 0, -1, NULL, NULL, 1, 20, '1001/24');
INSERT INTO "OPDN" VALUES (1, 7001, '2024-02-28', 'C', 'V10000', 'Office Supplies Ltd', 'DN-5531', NULL, '8 Industry St, Petah Tikva', -1, 1, 1, 'N', 'N', NULL);
INSERT INTO "PDN1" VALUES (1, 0, 22, 1, '6001', 1, 18, '1001/24');
INSERT INTO "OPCH" VALUES
 (1, 8001, '2024-03-02', 'C', 'V10000', 'Office Supplies Ltd', 'INV-5531', 'Based on goods receipt 7001', '8 Industry St, Petah Tikva', -1, -1, 1, 'N', 'N', NULL),
 (2, 8002, '2024-03-18', 'O', 'V20000', 'Tech Parts Inc', 'TP-90412', 'Network switches', '40 Hi-Tech Park, Haifa', -1, -1, 3, 'N', 'N', NULL);
INSERT INTO "PCH1" VALUES (1, 0, 20, 1, '7001', 1, 19, '1001/24'), (2, 0, -1, NULL, NULL, NULL, -1, '1002/24');
INSERT INTO "ORPC" VALUES (1, 9001, '2024-03-09', 'O', 'V10000', 'Office Supplies Ltd', 'CR-118', 'Damaged chair', '8 Industry St, Petah Tikva', -1, -1, 1, 'N', 'N', NULL);
INSERT INTO "RPC1" VALUES (1, 0, 18, 1, '8001', NULL, -1, '1001/24');

-- Journal entries: Number as on the header (the reports read it from the lines too), ShortName
-- is the business partner or account of the line, Project "<project>/<case>".
CREATE TABLE "OJDT" ("TransId" INT PRIMARY KEY, "Number" INT, "Memo" VARCHAR(50), "RefDate" DATE,
  "CreateDate" DATE, "UserSign" INT);
CREATE TABLE "JDT1" ("TransId" INT NOT NULL, "Line_ID" INT NOT NULL, "Number" INT,
  "ShortName" VARCHAR(15), "RefDate" DATE, "Project" VARCHAR(20), PRIMARY KEY ("TransId", "Line_ID"));
INSERT INTO "OJDT" VALUES (1, 1, 'A/R invoice - C20000', '2024-03-20', '2024-03-20', 1),
 (2, 2, 'A/R invoice - C40000', '2024-04-02', '2024-04-02', 3), (3, 3, 'A/P invoice - V20000', '2024-03-18', '2024-03-18', 3);
INSERT INTO "JDT1" VALUES (1, 0, 1, 'C20000', '2024-03-20', '1001/24'), (1, 1, 1, '4000', '2024-03-20', '1001/24'),
 (2, 0, 2, 'C40000', '2024-04-02', '1003/24'), (2, 1, 2, '4000', '2024-04-02', '1003/24'),
 (3, 0, 3, 'V20000', '2024-03-18', '1002/24'), (3, 1, 3, '5000', '2024-03-18', '1002/24');

CREATE TABLE "OACT" ("AcctCode" VARCHAR(15) PRIMARY KEY, "AcctName" VARCHAR(100), "FormatCode" VARCHAR(210),
  "CreateDate" DATE, "UserSign" INT);
INSERT INTO "OACT" VALUES ('4000', 'Sales revenue', '4000', '2024-01-01', 1), ('5000', 'Purchases', '5000', '2024-01-01', 1);

-- Service calls (status: OSCS.StatusID), activities, service contracts, opportunities.
CREATE TABLE "OSCS" ("StatusID" SMALLINT PRIMARY KEY, "Name" VARCHAR(30));
INSERT INTO "OSCS" VALUES (-3, 'Open'), (-2, 'Pending'), (-1, 'Closed');
CREATE TABLE "OSCL" ("callID" INT PRIMARY KEY, "subject" VARCHAR(254), "customer" VARCHAR(15),
  "custmrName" VARCHAR(100), "descrption" TEXT, "createDate" DATE, "status" SMALLINT, "UserSign" INT);
INSERT INTO "OSCL" VALUES (1, 'Desk drawer stuck', 'C20000', 'Cohen Building Ltd', 'Drawer of a desk from delivery 2001 does not open', '2024-03-22', -3, 1),
 (2, 'Chair wheel broken', 'C30000', 'Levi Trading', 'Replaced on site', '2024-03-28', -1, 2);
CREATE TABLE "OCLG" ("ClgCode" INT PRIMARY KEY, "CardCode" VARCHAR(15), "Notes" TEXT, "CntctDate" DATE,
  "Recontact" DATE, "Closed" VARCHAR(1), "CloseDate" DATE, "UserSign" INT);
INSERT INTO "OCLG" VALUES (1, 'C20000', 'Called about the delivery date', '2024-03-06', '2024-03-08', 'Y', '2024-03-08', 1),
 (2, 'C40000', 'Meeting on the installation', '2024-04-01', '2024-04-10', 'N', NULL, 3);
CREATE TABLE "OCTR" ("ContractID" INT PRIMARY KEY, "CstmrCode" VARCHAR(15), "CstmrName" VARCHAR(100),
  "StartDate" DATE, "UserSign" INT);
INSERT INTO "OCTR" VALUES (1, 'C20000', 'Cohen Building Ltd', '2024-04-01', 1);
CREATE TABLE "OOPR" ("OpprId" INT PRIMARY KEY, "CardCode" VARCHAR(15), "CardName" VARCHAR(100),
  "Memo" VARCHAR(254), "OpenDate" DATE, "UserSign" INT);
INSERT INTO "OOPR" VALUES (1, 'C30000', 'Levi Trading', 'Furniture for the second branch', '2024-04-03', 2);

-- Incoming payments (RCT3: their credit card lines, matched on DocNum), outgoing payments.
CREATE TABLE "ORCT" ("DocEntry" INT PRIMARY KEY, "DocNum" INT NOT NULL, "DocDate" DATE, "CardCode" VARCHAR(15),
  "CardName" VARCHAR(100), "Comments" VARCHAR(254), "UserSign" INT);
CREATE TABLE "OVPM" LIKE "ORCT";
CREATE TABLE "RCT3" ("DocNum" INT NOT NULL, "LineID" INT NOT NULL, PRIMARY KEY ("DocNum", "LineID"));
INSERT INTO "ORCT" VALUES (1, 10001, '2024-04-08', 'C30000', 'Levi Trading', 'Payment of invoice 3004', 1);
INSERT INTO "RCT3" VALUES (10001, 0);
INSERT INTO "OVPM" VALUES (1, 11001, '2024-03-30', 'V10000', 'Office Supplies Ltd', 'Payment of A/P invoice 8001', 1);

CREATE TABLE "OHEM" ("empID" INT PRIMARY KEY, "lastName" VARCHAR(50), "firstName" VARCHAR(50),
  "jobTitle" VARCHAR(20), "mobile" VARCHAR(50), "startDate" DATE, "UserSign" INT);
INSERT INTO "OHEM" VALUES (1, 'Levi', 'Dana', 'Sales', '050-7777777', '2020-05-01', 1);

-- Tables the Documents Report can list, left empty in the demo company.
CREATE TABLE "OIPF" ("DocEntry" INT PRIMARY KEY, "DocNum" INT, "DocDate" DATE, "CardCode" VARCHAR(15),
  "SuppName" VARCHAR(100), "Descr" VARCHAR(254), "UserSign" INT);
CREATE TABLE "OWOR" ("DocEntry" INT PRIMARY KEY, "DocNum" INT, "JrnlMemo" VARCHAR(50), "CreateDate" DATE,
  "DueDate" DATE, "UserSign" INT);
CREATE TABLE "OBNK" ("AcctCode" VARCHAR(15), "Sequence" INT, "AcctName" VARCHAR(100), "Memo" VARCHAR(100),
  "DueDate" DATE, "UserSign" INT, PRIMARY KEY ("AcctCode", "Sequence"));
CREATE TABLE "ODPS" ("DeposNum" INT PRIMARY KEY, "Memo" VARCHAR(254), "DeposDate" DATE, "UserSign" INT);
CREATE TABLE "OPKL" ("AbsEntry" INT PRIMARY KEY, "Remarks" TEXT, "PickDate" DATE, "UserSign" INT);
CREATE TABLE "OBTD" ("BatchNum" INT PRIMARY KEY, "MemoID" VARCHAR(50), "DateID" DATE, "UserSign" INT);
