-- Sample ERP database for the SQL Server stand-in: the offline flags of the profiles, the
-- source rows, and a body for each spwo_ procedure that MobileOfflineData calls. Companies 1 and
-- 2; profiles 10 (company 1) and 20 (company 2) are flagged for offline use, 30 is not and 40's
-- flag is NULL.
CREATE TABLE swm_regprofilesParams (fk_rg_id INTEGER, fk_cmp_seq INTEGER, fk_Aux_id INTEGER, rgp_SDActivateOffline INTEGER);
INSERT INTO swm_regprofilesParams VALUES (10, 1, 100, 1), (20, 2, 200, 1), (30, 1, 300, 0), (40, 2, 400, NULL);

CREATE TABLE codes (cmp_seq INTEGER, kind TEXT, code TEXT, name TEXT, rate REAL);
INSERT INTO codes VALUES
 (1, 'action', 'VIS', 'Visit', NULL), (1, 'action', 'ORD', 'Order', NULL), (2, 'action', 'COL', 'Collection', NULL),
 (1, 'bank', 'B01', 'First Bank', NULL), (2, 'bank', 'B02', 'Harbour Bank', NULL),
 (1, 'currency', 'EUR', 'Euro', 1.0), (1, 'currency', 'USD', 'US Dollar', 1.08), (2, 'currency', 'EUR', 'Euro', 1.0),
 (1, 'invoicetype', 'INV', 'Invoice', NULL), (1, 'invoicetype', 'CRN', 'Credit note', NULL), (2, 'invoicetype', 'INV', 'Invoice', NULL),
 (1, 'itemc', 'C1', 'Beverages', NULL), (2, 'itemc', 'C2', 'Snacks', NULL),
 (1, 'itemb', 'BR1', 'Brand One', NULL), (2, 'itemb', 'BR2', 'Brand Two', NULL),
 (1, 'menu', 'M01', 'Orders', NULL), (1, 'menu', 'M02', 'Receipts', NULL), (2, 'menu', 'M01', 'Orders', NULL),
 (1, 'reason', 'R1', 'Damaged', NULL), (2, 'reason', 'R2', 'Expired', NULL),
 (1, 'receiptmop', 'CASH', 'Cash', NULL), (1, 'receiptmop', 'CHQ', 'Cheque', NULL), (2, 'receiptmop', 'CASH', 'Cash', NULL),
 (1, 'retailmop', 'CASH', 'Cash', NULL), (2, 'retailmop', 'CARD', 'Card', NULL),
 (1, 'marital', 'S', 'Single', NULL), (1, 'marital', 'M', 'Married', NULL), (2, 'marital', 'S', 'Single', NULL),
 (1, 'activity', 'RET', 'Retail', NULL), (2, 'activity', 'WHS', 'Wholesale', NULL),
 (1, 'customercategory', 'A', 'Key account', NULL), (2, 'customercategory', 'B', 'Regular', NULL),
 (1, 'taxcategory', 'V24', 'Standard VAT', 24.0), (1, 'taxcategory', 'V13', 'Reduced VAT', 13.0), (2, 'taxcategory', 'V24', 'Standard VAT', 24.0),
 (1, 'country', 'GR', 'Greece', NULL), (2, 'country', 'CY', 'Cyprus', NULL),
 (1, 'report', 'DAY', 'Daily sales', NULL), (2, 'report', 'DAY', 'Daily sales', NULL);

CREATE TABLE customers (cmp_seq INTEGER, rg_id INTEGER, code TEXT, name TEXT, address TEXT, balance REAL, creditLimit REAL, contactName TEXT, phone TEXT, routeCode TEXT, visitDay INTEGER, info TEXT);
INSERT INTO customers VALUES
 (1, 10, 'CU001', 'O''Brien Market', NULL, 1250.5, 5000, 'Mary O''Brien', '210-5550101', 'RT1', 1, 'Closed on Sundays'),
 (1, 10, 'CU002', 'Corner Shop', '12 Main Street', 0, 1000, 'John Smith', '210-5550102', 'RT1', 3, 'Delivery before noon'),
 (1, 30, 'CU003', 'Seaside Kiosk', '1 Beach Road', 80, 500, 'Anna Papa', '210-5550103', 'RT3', 2, 'Seasonal'),
 (2, 20, 'CU101', 'Harbour Traders', '5 Port Avenue', 300.25, 8000, 'Nikos Demou', '22-555010', 'RT2', 5, 'Pays by card');

CREATE TABLE items (cmp_seq INTEGER, code TEXT, name TEXT, itemB TEXT, itemC TEXT, price REAL, stockQty REAL, kitCode TEXT, kitQty REAL, mandatoryQty REAL);
INSERT INTO items VALUES
 (1, 'IT01', 'Orange juice 1l', 'BR1', 'C1', 1.85, 120, 'KIT1', 6, 12),
 (1, 'IT02', 'Apple juice 1l', 'BR1', 'C1', 1.95, 80, 'KIT1', 6, NULL),
 (2, 'IT10', 'Crisps 150g', 'BR2', 'C2', 2.4, 300, NULL, NULL, 24);

CREATE TABLE excluded_items (cmp_seq INTEGER, clientCode TEXT, itemCode TEXT);
INSERT INTO excluded_items VALUES (1, 'CU002', 'IT02'), (2, 'CU101', 'IT10');

CREATE TABLE invoice_rates (cmp_seq INTEGER, currencyCode TEXT, rate REAL, rateDate TEXT);
INSERT INTO invoice_rates VALUES (1, 'USD', 1.07, '2026-01-02'), (1, 'USD', 1.09, '2999-01-01'), (2, 'EUR', 1.0, '2026-01-02');

CREATE TABLE params (cmp_seq INTEGER, rg_id INTEGER, name TEXT, value TEXT);
INSERT INTO params VALUES (1, 10, 'AllowCredit', 'Y'), (1, 10, 'DefaultWarehouse', 'W1'), (2, 20, 'AllowCredit', 'N');

CREATE TABLE promotions (cmp_seq INTEGER, code TEXT, kind TEXT, itemCode TEXT, priority INTEGER, discount REAL, freeQty REAL, fromQty REAL, toQty REAL, fromDate TEXT, toDate TEXT);
INSERT INTO promotions VALUES
 (1, 'PA1', 'A', 'IT01', 1, 10, NULL, NULL, NULL, '2026-01-01', '2999-12-31'),
 (1, 'PA2', 'A', 'IT02', 3, 5, NULL, NULL, NULL, '2000-01-01', '2000-12-31'),
 (1, 'PB1', 'B', 'IT02', 2, NULL, 1, NULL, NULL, '2026-01-01', '2999-12-31'),
 (1, 'PQ1', 'Q', NULL, 4, 3, NULL, 10, 49, '2026-01-01', '2999-12-31'),
 (2, 'PA9', 'A', 'IT10', 1, 15, NULL, NULL, NULL, '2026-01-01', '2999-12-31');

CREATE TABLE invoices (cmp_seq INTEGER, rg_id INTEGER, invoiceNo TEXT, clientCode TEXT, invoiceDate TEXT, amount REAL, balance REAL);
INSERT INTO invoices VALUES
 (1, 10, 'INV-1001', 'CU001', '2026-01-15', 900, 400), (1, 10, 'INV-1002', 'CU001', '2026-02-01', 850.5, 850.5),
 (1, 10, 'INV-1003', 'CU002', '2026-02-03', 120, 0), (2, 20, 'INV-2001', 'CU101', '2026-01-20', 300.25, 300.25);

CREATE TABLE sequences (cmp_seq INTEGER, rg_id INTEGER, docType TEXT, lastNumber INTEGER);
INSERT INTO sequences VALUES (1, 10, 'INV', 1003), (1, 10, 'REC', 57), (2, 20, 'INV', 2001);

CREATE TABLE warehouses (cmp_seq INTEGER, rg_id INTEGER, code TEXT, name TEXT);
INSERT INTO warehouses VALUES (1, 10, 'W1', 'Van 10'), (2, 20, 'W2', 'Van 20');

CREATE TABLE procedures (name TEXT PRIMARY KEY, body TEXT);
INSERT INTO procedures VALUES
 ('spwo_GetActionTypes', 'select code, name from codes where kind = ''action'' and cmp_seq = @intCmpSeq'),
 ('spwo_getBanks', 'select code, name from codes where kind = ''bank'' and cmp_seq = @intCmpSeq'),
 ('spwo_GetCustomers', 'select code, name, address, balance, creditLimit from customers where cmp_seq = @intCmpSeq and rg_id = @intProfileID'),
 ('spwo_GetRpauxName', 'select code as clientCode, contactName from customers where cmp_seq = @intCmpSeq and rg_id = @intProfileID'),
 ('spwo_GetCurrencies', 'select code, name, rate from codes where kind = ''currency'' and cmp_seq = @intCmpSeq'),
 ('spwo_getExcludeCustomersItems', 'select e.clientCode, e.itemCode from excluded_items e join customers c on c.code = e.clientCode where e.cmp_seq = @intCmpSeq and c.rg_id = @intProfileID'),
 ('spwo_GetInvoiceRate', 'select currencyCode, rate, rateDate from invoice_rates where cmp_seq = @intCmpSeq and rateDate <= @dteDate'),
 ('spwo_GetInvoiceTypes', 'select code, name from codes where kind = ''invoicetype'' and cmp_seq = @intCmpSeq'),
 ('spwo_GetItemc', 'select code, name from codes where kind = ''itemc'' and cmp_seq = @intCmpSeq'),
 ('spwo_GetItemB', 'select code, name from codes where kind = ''itemb'' and cmp_seq = @intCmpSeq'),
 ('spwo_GetItems', 'select code, name, itemB, itemC, price, stockQty from items where cmp_seq = @intCmpSeq'),
 ('spwo_GetItemsKits', 'select kitCode, code as itemCode, kitQty as qty from items where cmp_seq = @intCmpSeq and kitCode is not null'),
 ('spwo_getMenus', 'select code, name from codes where kind = ''menu'' and cmp_seq = @intCmpSeq'),
 ('spwo_GetParams', 'select name, value from params where cmp_seq = @intCmpSeq and rg_id = @intProfileID'),
 ('spwo_GetRpauxPhone', 'select code as clientCode, phone from customers where cmp_seq = @intCmpSeq and rg_id = @intProfileID'),
 ('spwo_GetPricelist', 'select code as itemCode, price from items where cmp_seq = @intCmpSeq'),
 ('spwo_GetPromotionA', 'select code, itemCode, discount, fromDate, toDate from promotions where kind = ''A'' and cmp_seq = @intCmpSeq and @dteDate between fromDate and toDate'),
 ('spwo_GetPromotionPriority', 'select code, priority from promotions where cmp_seq = @intCmpSeq and @dteDate between fromDate and toDate'),
 ('spwo_GetPromotionB', 'select code, itemCode, freeQty from promotions where kind = ''B'' and cmp_seq = @intCmpSeq and @dteDate between fromDate and toDate'),
 ('spwo_GetPromotionByBracketQty', 'select code, fromQty, toQty, discount from promotions where kind = ''Q'' and cmp_seq = @intCmpSeq and @dteDate between fromDate and toDate'),
 ('spwo_GetReason', 'select code, name from codes where kind = ''reason'' and cmp_seq = @intCmpSeq'),
 ('spwo_GetReceiptInvoices', 'select invoiceNo, clientCode, invoiceDate, amount, balance from invoices where cmp_seq = @intCmpSeq and rg_id = @intProfileID and balance > 0 and invoiceDate <= @dteDate'),
 ('spwo_GetReceiptMop', 'select code, name from codes where kind = ''receiptmop'' and cmp_seq = @intCmpSeq'),
 ('spwo_GetSalesmanWarehouse', 'select code, name from warehouses where cmp_seq = @intCmpSeq and rg_id = @intProfileID'),
 ('spwo_GetRetailInvMop', 'select code, name from codes where kind = ''retailmop'' and cmp_seq = @intCmpSeq'),
 ('spwo_GetSequences', 'select docType, lastNumber from sequences where cmp_seq = @intCmpSeq and rg_id = @intProfileID'),
 ('spwo_GetMaritalStatus', 'select code, name from codes where kind = ''marital'' and cmp_seq = @intCmpSeq'),
 ('spwo_GetActivity', 'select code, name from codes where kind = ''activity'' and cmp_seq = @intCmpSeq'),
 ('spwo_GetCustomerCategory', 'select code, name from codes where kind = ''customercategory'' and cmp_seq = @intCmpSeq'),
 ('spwo_GetTaxCategory', 'select code, name, rate from codes where kind = ''taxcategory'' and cmp_seq = @intCmpSeq'),
 ('spwo_GetCountry', 'select code, name from codes where kind = ''country'' and cmp_seq = @intCmpSeq'),
 ('spwo_GetSalesmanRoutes', 'select routeCode, code as clientCode, visitDay from customers where cmp_seq = @intCmpSeq and rg_id = @intProfileID'),
 ('spwo_GetReports', 'select code, name from codes where kind = ''report'' and cmp_seq = @intCmpSeq'),
 ('spwo_GetCustomersAddInfo', 'select code as clientCode, info from customers where cmp_seq = @intCmpSeq and rg_id = @intProfileID'),
 ('spwo_GetMandatoryCatalogItems', 'select code as itemCode, mandatoryQty as qty from items where cmp_seq = @intCmpSeq and mandatoryQty is not null');
