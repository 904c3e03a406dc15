-- Sample data for the example: two order days, Monday 2026-12-14 and Wednesday 2026-12-16.
INSERT INTO ProductGroup VALUES (1, 1, 'G1', 'Food'), (2, 1, 'G2', 'Drinks');
INSERT INTO ProductDept VALUES (10, 1, 'D10', 'Grill'), (20, 2, 'D20', 'Bar');
INSERT INTO Products VALUES (101, 10, 'P101', 'Steak'), (102, 10, 'P102', 'Burger'), (201, 20, 'P201', 'Mojito');
INSERT INTO Staffs VALUES (1, 'S1', 'Anna', 'Lee'), (2, 'S2', 'Ben', NULL);
INSERT INTO Property VALUES (0);
INSERT INTO DocumentType VALUES (1, 1, 0, 'RC');

-- TransactionID, ComputerID, CloseComputerID, DocType, ReceiptYear, ReceiptMonth, ReceiptID, TransactionStatusID
INSERT INTO OrderTransaction VALUES
  (1, 1, 1, 1, 2026, 12, 42, 2),
  (2, 1, 1, 1, 0, 0, 0, 1),
  (3, 1, 1, 1, 2026, 12, 43, 2);

INSERT INTO OrderProcessDetail (TransactionID, ComputerID, ProcessID, SubProcessID, ProductLevelID, OrderDate,
  ProductID, ProductName, ProductAmount, SubmitOrderDateTime, FinishDateTime, SubmitOrderStaffID, TableID, DisplayTableName) VALUES
  (1, 1, 1, 0, 1, '2026-12-14', 101, 'Steak', 2, '2026-12-14 12:00:00', '2026-12-14 12:10:00', 1, 5, 'T5'),
  (1, 1, 2, 0, 1, '2026-12-14', 101, 'Steak', 1, '2026-12-14 12:01:00', '2026-12-14 12:05:00', 1, 5, 'T5'),
  (1, 1, 3, 0, 1, '2026-12-14', 201, 'Mojito', 1, '2026-12-14 12:00:30', '2026-12-14 12:02:00', 1, 5, 'T5'),
  (2, 1, 1, 0, 1, '2026-12-14', 102, 'Burger', 1, '2026-12-14 19:00:00', '2026-12-14 19:12:30', 2, 7, 'T7'),
  (2, 1, 2, 0, 1, '2026-12-14', 0, 'Special soup', 1, '2026-12-14 19:00:00', NULL, 2, 7, 'T7'),
  (3, 1, 1, 0, 1, '2026-12-16', 101, 'Steak', 1, '2026-12-16 20:00:00', '2026-12-16 20:08:00', 1, 2, 'T2'),
  (3, 1, 2, 0, 1, '2026-12-16', 201, 'Mojito', 2, '2026-12-16 20:00:00', '2026-12-16 20:03:00', 1, 2, 'T2'),
  (3, 1, 3, 0, 1, '2026-12-16', 0, 'Special soup', 1, '2026-12-16 20:00:00', '2026-12-16 20:20:00', 1, 2, 'T2');
