-- The tests' rows: document 1 of shop 1, status 1 (working), with two lines, the second of VAT type 2.
INSERT INTO provinces VALUES (1, 1, 'Bangkok'), (1, 2, 'กรุงเทพมหานคร');
INSERT INTO companies VALUES (1, 'Siam Foods Co., Ltd.', '99 Sukhumvit Rd.', 'Khlong Toei', 1, '10110', '02-111-2222', '02-111-2223', '0105551234567');
INSERT INTO inventories VALUES (1, 'Central Kitchen', 1), (2, 'Silom Branch', 1);
INSERT INTO staffs VALUES (1, 'Somchai', 'Jaidee'), (2, 'Suda', 'Rakdee');
INSERT INTO staffroleinventories VALUES (1, 1), (1, 2);
INSERT INTO vendors VALUES (1, 'V001', 'Fresh Supply', '12 Rama IV', 'Wang Mai', 'Pathum Wan', 1, '10330', '02-333-4444', '02-333-4445', 2, 30);
INSERT INTO documenttypes VALUES (3, 1, 'Transfer'), (3, 2, 'ใบโอนสินค้า');
INSERT INTO materials VALUES (1, 'M001', 'Jasmine rice'), (2, 'M002', 'Fish sauce');
INSERT INTO units VALUES (1, 'kg'), (2, 'bottle');
INSERT INTO documents VALUES (1, 1, 3, 'TR-0001', 'REF-01', 'INV-01', '2026-12-01', 1, 'Weekly stock', 1, 1, 2, 1, NULL, 1, 2, 0, 0, '2026-12-01 09:00:00', '2026-12-02 10:30:00', NULL, NULL);
INSERT INTO documentdetails (DocumentID, ShopID, MaterialID, UnitID, Amount, PricePerUnit, MaterialDiscount, MaterialVAT, MaterialVATType)
VALUES (1, 1, 1, 1, 10, 35.50, 5, 22.90, 1), (1, 1, 2, 2, 4, 25, 0, 7, 2);
