-- The minimal site to start with: site MAIN (tax 7%, price list 1), admin ADMIN / 1234, resident
-- 1001 with $25.00, product SOAP (UPC 012345678905) at $1.50 taxable, and the handheld's settings.
INSERT INTO CustomerDetails (Code, Name, TaxRate, PriceListID) VALUES ('MAIN', 'Main Facility', 7000, 1);
INSERT INTO Users VALUES (1, 'ADMIN', '1234', 1, 1);
INSERT INTO Entities VALUES (1, 'DOE, JOHN', 123456789, '1001', 'A', '1', '2', '3', '1980-05-01 00:00:00', 'M', 1, 1);
INSERT INTO Accounts (EntityID, AccountNumber, Balance) VALUES (1, 2000, 25.00);
INSERT INTO ProductGroups VALUES (1, 10);
INSERT INTO Products VALUES (1, 101, 'SOAP', 1);
INSERT INTO ProductUPCs VALUES ('012345678905', 1);
INSERT INTO ProductPricing VALUES (1, 1, 1, 150, 7000, 1, 1);
INSERT INTO Registry (SiteID, StationID, UserID, Name, Value) VALUES
  (0, 0, 0, 'DBVersion', '100'),
  (0, 0, 0, 'HHRemoveBarcode', 'REMOVE'),
  (0, 0, 0, 'HHCompleteBarcode', 'COMPLETE'),
  (0, 0, 0, 'HHPrintBarcode', 'PRINT'),
  (0, 0, 0, 'HHCancelBarcode', 'CANCEL'),
  (0, 0, 0, 'ReceiptComSigLine', 'True'),
  (0, 0, 0, 'RcptAuthState', 'I authorize this purchase.'),
  (0, 0, 0, 'MaxPurchaseAmount', '5000'),
  (0, 0, 0, 'NonCommissaryBalance', '0');
