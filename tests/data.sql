-- Sample data: a purchase order (1) and the receive document (2) that refers to it.
DELETE FROM shop; DELETE FROM staffroleshop; DELETE FROM staff; DELETE FROM province; DELETE FROM vendor; DELETE FROM material;
DELETE FROM documenttype; DELETE FROM document; DELETE FROM docdetail; DELETE FROM companyprofile;
INSERT INTO shop VALUES (1, 'Main Store'), (2, 'Branch Store');
INSERT INTO staffroleshop VALUES (2, 1), (2, 2);
INSERT INTO staff VALUES (2, 'Somchai', 'Jaidee');
INSERT INTO province VALUES (10, 1, 'Bangkok'), (10, 2, 'กรุงเทพมหานคร');
INSERT INTO vendor VALUES (1, 'V001', 'Siam Supply', '12 Rama 4 Rd.', 'Floor 2', 'Pathumwan', 10, '10330', '02-111-2222', '02-111-2223');
INSERT INTO material VALUES (1, 'M001', 'Sugar', 'kg'), (2, 'M002', 'Flour', 'kg'), (3, 'M003', 'Oil', 'bottle'), (4, 'M004', 'Salt', 'pack');
INSERT INTO documenttype VALUES (1, 1, 'Purchase Order', 'CRPurchaseOrder-EN.rpt'), (1, 2, 'ใบสั่งซื้อ', ''), (2, 1, 'Receive Purchase', ''), (2, 2, 'ใบรับสินค้า', '');
INSERT INTO document (DocumentID, ShopID, DocumentType, DocumentStatus, DocumentNumber, DocumentDate, VendorID, DocumentInventoryID, InsertStaffID, InsertDate, UpdateDate)
  VALUES (1, 1, 1, 2, 'PO-0001', '2026-12-01', 1, 1, 2, '2026-12-01 09:00', '2026-12-01 09:00');
INSERT INTO document (DocumentID, ShopID, DocumentType, DocumentStatus, DocumentNumber, DocumentRefNumber, InvoiceRef, DocumentDate, DueDate, VendorID,
  TermOfPayment, CreditDay, DocumentInventoryID, RefDocumentID, RefShopID, InsertStaffID, UpdateStaffID, ApproveDocStaffID, InsertDate, UpdateDate, ApproveDate)
  VALUES (2, 1, 2, 2, 'RO-0001', 'PO-0001', 'INV-77', '2026-12-05', '2027-01-04', 1, 2, 30, 1, 1, 1, 2, 2, 2, '2026-12-05 10:00', '2026-12-05 10:30', '2026-12-05 11:00');
INSERT INTO docdetail VALUES (1, 1, 1, 1, 10, 20, 0, 0, 0, 200), (2, 1, 1, 2, 5, 50, 0, 0, 1, 250), (3, 1, 1, 3, 12, 100, 0, 84, 2, 1200),
  (1, 2, 1, 1, 10, 20, 0, 0, 0, 200), (2, 2, 1, 2, 4, 50, 10, 0, 1, 190), (3, 2, 1, 3, 12, 100, 0, 84, 2, 1200), (4, 2, 1, 4, 2, 15.25, 0, 0, 0, 30.5);
INSERT INTO companyprofile VALUES (1, 'Good Food Co., Ltd.', '99 Silom Rd.', '', 'Bangrak', '02-333-4444', '02-333-4445', '0105551234567');
