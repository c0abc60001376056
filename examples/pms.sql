-- Example PMS data for examples/start.sh, loaded after src/schema.sql.
-- Company Demo Pharma (GSTIN 27AABCD1234E1Z8); CGST/SGST/IGST tax accounts 901-903 and plan GST18.
-- Sale bill '101' is clean (party 201, 1000 + 90 + 90 = 1180, 15/10/2020) and has an IRN in Einvoice;
-- bill '102' has exceptions (party 202 with a wrong GSTIN, product 2 without HSN and unit).
-- Operators: admin (group 0), manager (group 1), clerk (group 2).
INSERT INTO company VALUES ('Demo Pharma', '1 Market Road', 'Fort', 'Mumbai', '400001', '27', '9820000000',
  'info@demopharma.in', '27AABCD1234E1Z8', '2020-04-01', '2021-03-31');
INSERT INTO statemaster VALUES ('27', 'Maharashtra');
INSERT INTO party (pcode, pname, bstno, address1, address2, city, pincode, email, phone1, statecode, SEZTYPE, accounttype) VALUES
  (201, 'Sharma Traders', '27AAPFU0939F1ZV', '12 Station Road', '', 'Pune', '411001', 'sharma@example.in', '9822000001', '27', 0, 1),
  (202, 'Wrong Gst Traders', '27AAPFU0939F1ZA', '5 Mill Lane', '', 'Nashik', '422001', '', '9822000002', '27', 0, 1),
  (203, 'Gupta Stores', '27AAGFS5678M1ZD', '8 Bazar Peth', '', NULL, '413001', '', '9822000003', '27', 0, 1),
  (901, 'C.G.S.T 9', '', '', '', '', '', '', '', '27', 0, 20),
  (902, 'S.G.S.T 9', '', '', '', '', '', '', '', '27', 0, 20),
  (903, 'I.G.S.T 18', '', '', '', '', '', '', '', '27', 0, 20);
INSERT INTO taxplanstructure VALUES ('CGST', 2, 901), ('SGST', 0, 902), ('IGST', 1, 903);
INSERT INTO taxplan VALUES ('GST18', 901, 9, 1, 0, 1, 0, 1), ('GST18', 902, 9, 1, 0, 2, 0, 1), ('IGST18', 903, 18, 1, 0, 1, 0, 1);
INSERT INTO [unit] VALUES (1, 'BOX');
INSERT INTO product VALUES (1, '8901234567890', 'Paracetamol 500', '30049099', 1, 'G', 1),
  (2, '', 'Loose Cotton', '', NULL, 'G', 1);
INSERT INTO stock VALUES (1, 'B1', '2022-12-31'), (2, 'B2', '2022-06-30');
INSERT INTO sale (invno, invdate, seriesname, csno, pcode, gross, prodwisediscount, frieght, Otheradj, roundedoff, PLACEOFSUPPLY, SUPDELIVERYISSAME) VALUES
  ('101', '2020-10-15', 'A', '1', 201, 1180, 0, 0, 0, 0, '27', 1),
  ('102', '2020-10-16', 'A', '2', 202, 1180, 0, 0, 0, 0, '27', 1);
INSERT INTO saledetail VALUES ('101', 1, 'B1', 1, 'GST18', 10, 0, 0, 100, 1000, 0, 0, 0, 180, 1180),
  ('102', 2, 'B2', 1, 'GST18', 5, 0, 0, 200, 1000, 0, 0, 0, 180, 1180);
ALTER TABLE Sale_TaxAc ADD COLUMN [901_C@G@S@T9] REAL;
ALTER TABLE Sale_TaxAc ADD COLUMN [901_ON_AMT_C@G@S@T9] REAL;
ALTER TABLE Sale_TaxAc ADD COLUMN [902_S@G@S@T9] REAL;
ALTER TABLE Sale_TaxAc ADD COLUMN [902_ON_AMT_S@G@S@T9] REAL;
ALTER TABLE Sale_TaxAc ADD COLUMN [903_I@G@S@T18] REAL;
ALTER TABLE Sale_TaxAc ADD COLUMN [903_ON_AMT_I@G@S@T18] REAL;
INSERT INTO Sale_TaxAc VALUES ('101', 1, 'B1', 1, 90, 1000, 90, 1000, 0, 0), ('102', 2, 'B2', 1, 90, 1000, 90, 1000, 0, 0);
INSERT INTO Operator VALUES (1, 'admin', 'admin123', 0), (2, 'manager', 'manager123', 1), (3, 'clerk', 'clerk123', 2);
INSERT INTO Einvoice VALUES ('101', '3b5c1f7e9d2a4c6b8e0f1a3c5e7b9d2f4a6c8e0b1d3f5a7c9e2b4d6f8a0c1e3b');
