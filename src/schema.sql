-- The tables and columns of the PMS Access database that the library's SQL names, in their plainest
-- form for SQLite (see README): text as TEXT, whole numbers as INTEGER, amounts as REAL, dates as
-- DATETIME holding 'yyyy-MM-dd'.
-- A *_TaxAc table holds, beside invno, pno1, batchno and prodpos, two columns per tax account
-- (party.accounttype = 20): [<pcode>_<pname>] (the tax) and [<pcode>_ON_AMT_<pname>] (the amount it
-- is on), pname with '.' written '@' and its spaces dropped (pmsMdlGSTReports.TaxTableValidation.vb);
-- data that adds a tax account adds its columns (ALTER TABLE … ADD COLUMN … REAL).
CREATE TABLE company (name TEXT, address1 TEXT, address2 TEXT, city TEXT, pincode TEXT, statecode TEXT,
  Phone1 TEXT, Email TEXT, bstno TEXT, yearfrom DATETIME, yearto DATETIME);
CREATE TABLE statemaster (statecode TEXT, statename TEXT);
CREATE TABLE party (pcode INTEGER, pname TEXT, bstno TEXT, address1 TEXT, address2 TEXT, city TEXT,
  pincode TEXT, email TEXT, phone1 TEXT, statecode TEXT, SEZTYPE INTEGER, PLACEOFSUPPLY TEXT,
  accounttype INTEGER);
CREATE TABLE product (pno1 INTEGER, pno TEXT, pname TEXT, prodpack TEXT, unit INTEGER,
  producttype TEXT, gstProdCategory INTEGER);
CREATE TABLE [unit] (unitno INTEGER, unitname TEXT);
CREATE TABLE stock (pno1 INTEGER, batchno TEXT, expdate DATETIME);
CREATE TABLE taxplan (taxname TEXT, account INTEGER, percent REAL, afterbefore INTEGER,
  LessPerOnAmt REAL, orderby INTEGER, TAXINQTY REAL, applicablefor INTEGER);
CREATE TABLE taxplanstructure (StructureName TEXT, gsttype INTEGER, AccountNo INTEGER);
CREATE TABLE TransportMaster (transId TEXT, Transportname TEXT);
CREATE TABLE sale (invno TEXT, invdate DATETIME, seriesname TEXT, csno TEXT, pcode INTEGER,
  gross REAL, prodwisediscount REAL, frieght REAL, Otheradj REAL, roundedoff REAL,
  PLACEOFSUPPLY TEXT, STATECODESUPPLY TEXT, SUPDELIVERYISSAME INTEGER, ADDRESSOFDELIVERY TEXT,
  PLACEOFDELIVERY TEXT, DELIVERYSTATE TEXT, Deliverypincode TEXT, transport TEXT,
  TransModeNo INTEGER, PartyDistanceInKM REAL, lrno TEXT, lrdate DATETIME, VehicleNo TEXT);
CREATE TABLE saledetail (invno TEXT, pno1 INTEGER, batchno TEXT, productpos INTEGER, taxper TEXT,
  quantity REAL, freequantity REAL, repqty REAL, rate REAL, amount REAL, discount REAL,
  discountrs REAL, DisForNet REAL, tax REAL, netamount REAL);
CREATE TABLE Sale_TaxAc (invno TEXT, pno1 INTEGER, batchno TEXT, prodpos INTEGER);
CREATE TABLE Credit (creditno TEXT, creditdate DATETIME, seriesname TEXT, csno TEXT, pcode INTEGER,
  gross REAL);
CREATE TABLE Creditdetail (creditno TEXT, pno1 INTEGER, batchno TEXT, productpos INTEGER,
  taxtype TEXT, quantity REAL, quantityfree REAL, qtyrepl REAL, amount REAL, discount REAL,
  taxamount REAL, prodtax REAL);
CREATE TABLE Credit_TaxAc (invno TEXT, pno1 INTEGER, batchno TEXT, prodpos INTEGER);
CREATE TABLE Debit (creditno TEXT, creditdate DATETIME, seriesname TEXT, csno TEXT, pcode INTEGER,
  gross REAL);
CREATE TABLE Debitdetail (creditno TEXT, pno1 INTEGER, batchno TEXT, productpos INTEGER,
  taxtype TEXT, quantity REAL, quantityfree REAL, amount REAL, discount REAL, taxamount REAL);
CREATE TABLE Debit_TaxAc (invno TEXT, pno1 INTEGER, batchno TEXT, prodpos INTEGER);
CREATE TABLE Operator (Sno INTEGER, UserName TEXT, [password] TEXT, [group] INTEGER);
CREATE TABLE Einvoice (invno TEXT, IRN TEXT);
CREATE TABLE EWayApiSetting (GSTIN TEXT, UserName TEXT, [Password] TEXT, AuthToken TEXT,
  TokenExpiry DATETIME, TrialMode INTEGER);
CREATE TABLE EWayApiTestSetting (GSTIN TEXT, UserName TEXT, [Password] TEXT, AuthToken TEXT,
  TokenExpiry DATETIME, TrialMode INTEGER);
