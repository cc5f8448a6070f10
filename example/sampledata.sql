-- Sample data of the example host: the owner company with its bank accounts, base currency,
-- options, partners with open invoices and outgoing payments.
INSERT INTO EREmployee (ID, Code, Name, FirstName, Surname, Street, Town_County, PostCode, Region) VALUES
  (1, 'MARI', 'Mari Maasikas', 'Mari', 'Maasikas', 'Lai 3', 'Tallinn', '10133', 'Harjumaa'),
  (2, 'JAAN', 'Jaan Tamm', 'Jaan', 'Tamm', 'Ringi 12', 'Parnu', '80010', 'Parnumaa');
INSERT INTO SAFUser (ID, Name, IDEREmployee) VALUES (1, 'mari', 1);
INSERT INTO GRCurrency (ID, Code, Name) VALUES (1, 'EUR', 'Euro'), (2, 'USD', 'US dollar');
INSERT INTO GRCurValue (IDGRCurrency, ChangeDate, ConversionRate) VALUES (2, '2026-12-01', 0.9), (2, '2026-12-14', 0.95);

INSERT INTO GRCompany (ID, Code, Name, RegNo, Country, LocationAddr) VALUES
  (1, 'OWNER', 'Mellaria Demo OU', '10000001', 'EE', 'Tartu mnt 1, Tallinn'),
  (2, 'KASK', 'Kask ja Poeg AS', '10000002', 'EE', 'Puiestee 5, Tartu'),
  (3, 'NORD', 'Nordic Supplies AB', '556000-0003', 'SE', 'Storgatan 7, Stockholm'),
  (4, 'TAMM', 'Tamm OU', '10000004', 'EE', 'Pikk 9, Parnu');
INSERT INTO GRBank (ID, Code, Name, LocationAddr, CorrespAccount) VALUES
  (1, 'HAB', 'Swedbank', 'Tallinn', 'HABAEE2X'),
  (2, 'SEB', 'SEB Pank', 'Tallinn', 'EEUHEE2X'),
  (3, 'NDEA', 'Nordea Bank', 'Stockholm', 'NDEASESS');
INSERT INTO GRBankAccount (ID, Code, Name, BankAccNo, IBAN, IDGRBank, IDGRCompany, IDGRCurrency, ForeignAccount, IsDefault) VALUES
  (1, 'SWED-EUR', 'SWED-EUR', 'EE382200221020145685', 'EE382200221020145685', 1, 1, 1, 0, 1),
  (2, 'KASK-SEB', 'KASK-SEB', 'EE471000001020145685', 'EE471000001020145685', 2, 2, 1, 0, 1),
  (3, 'NORD-NDEA', 'NORD-NDEA', '3300-1234567', '', 3, 3, 1, 1, 1);

INSERT INTO SAFOption (Category, Name, OptValue) VALUES
  ('GRCurrency', 'BaseCurrency', '1'),
  ('Owner', 'GRCompany', '1'),
  ('StoredProcs', 'ExportSEPAXML', '0'),
  ('DateFixed', 'BANK', '46357');  -- 2026-12-01 as an OLE date: no bank voucher before it
INSERT INTO SAFUserOption (IDSAFUser, Category, Name, OptValue) VALUES
  (NULL, 'VDBankIn', 'GRDocType', '1'),
  (NULL, 'VDBankIn', 'GRDocSeries', '1'),
  (1, 'VDBankIn', 'GRBankAccount', '1');

-- Open sales invoices with reference numbers: 201 in EUR, 202 in USD, 203 the next invoice of
-- 201's reference for the same amount, 204 to 206 paid in the B4B, Alert and Moka samples.
INSERT INTO gdocument (ID, RefType, DocState, SourceDocNo, DocDate, IDPartner, PartnerName, PartnerAddr, IDOwner, IDGRCurrency,
  TotalAmount, ReferenceNo) VALUES
  (201, 'SDInvoice', 'H', 'A-201', '2026-12-02', 2, 'Kask ja Poeg AS', 'Puiestee 5, Tartu', 1, 1, 1250.5, '1234561'),
  (202, 'SDInvoice', 'H', 'A-202', '2026-12-03', 3, 'Nordic Supplies AB', 'Storgatan 7, Stockholm', 1, 2, 500, '7777770'),
  (203, 'SDInvoice', 'H', 'A-203', '2026-12-09', 2, 'Kask ja Poeg AS', 'Puiestee 5, Tartu', 1, 1, 1250.5, '1234561'),
  (204, 'SDInvoice', 'H', 'A-204', '2026-12-04', 4, 'Tamm OU', 'Pikk 9, Parnu', 1, 1, 75, '1111113'),
  (205, 'SDInvoice', 'H', 'A-205', '2026-12-05', 2, 'Kask ja Poeg AS', 'Puiestee 5, Tartu', 1, 1, 120, '2222226'),
  (206, 'SDInvoice', 'H', 'A-206', '2026-12-06', 2, 'Kask ja Poeg AS', 'Puiestee 5, Tartu', 1, 1, 42, '3333339');

-- Outgoing payments: 1 domestic with a reference number, 2 foreign with payment cost and country,
-- 3 with no partner account, 4 with neither reference nor explanation.
INSERT INTO gdocument (ID, RefType, DocState, SourceDocNo, DocDate, IDPartner, PartnerName, IDOwnerBAcc, IDPartnerBAcc,
  IDGRCurrency, TotalAmount, ReferenceNo, Explanation, IsOutGo, PaymentCost, Country) VALUES
  (101, 'VDBank', 'H', 'P-101', '2026-12-10', 2, 'Kask ja Poeg AS', 1, 2, 1, 1250.5, '1234561', 'Invoice 55', 1, NULL, NULL),
  (102, 'VDBank', 'H', 'P-102', '2026-12-11', 3, 'Nordic Supplies AB', 1, 3, 1, 310, '', 'Order 7781', 1, 'SHR', 'SE'),
  (103, 'VDBank', 'H', 'P-103', '2026-12-11', 4, 'Tamm OU', 1, NULL, 1, 99.9, '', 'Rent', 1, NULL, NULL),
  (104, 'VDBank', 'H', 'P-104', '2026-12-12', 2, 'Kask ja Poeg AS', 1, 2, 1, 40, '', '', 1, NULL, NULL);

-- Payroll: report 301 pays Mari her net pay and Jaan his, less a holdback paid to his second
-- account. Purchase invoices 401 and 402 repay the two workers' expenses.
INSERT INTO WRPerson (ID, Code, IDEREmployee, CountryCode, BankAccNo, IDGRBank, AccountOwner, BankAccNo2, IDGRBank2,
  AccountOwner2, IDWRPayHoldback2) VALUES
  (1, 'P-MARI', 1, 'EE', 'EE471000001020145685', 2, '', NULL, NULL, NULL, NULL),
  (2, 'P-JAAN', 2, 'EE', 'EE382200221020145685', 1, '', 'EE471000001020145685', 2, 'Kask ja Poeg AS', 7);
INSERT INTO WPReport (ID, SourceDocNo, DocDate, CurrencyMode) VALUES (301, 'PAY-12', '2026-12-31', '');
INSERT INTO WDocumentRow (ID, IDWDocument, IDWRPerson, IDWRPayHoldback, Amount) VALUES
  (1, 31, 1, NULL, 1500), (2, 31, 2, NULL, 1200), (3, 31, 2, 7, 150);
INSERT INTO WPReportRow (ID, IDWPReport, IDWRPerson, IDWRPayHoldback, IDWDocumentRow, AmountBase, AmountRef) VALUES
  (1, 301, 1, NULL, 1, 1500, 1500), (2, 301, 2, NULL, 2, 1200, 1200), (3, 301, 2, 7, 3, 150, 150);
INSERT INTO gdocument (ID, RefType, DocState, SourceDocNo, DocDate, IDGRCurrency, TotalAmount) VALUES
  (401, 'PDInvoice', 'H', 'E-401', '2026-12-12', 1, 35.5),
  (402, 'PDInvoice', 'H', 'E-402', '2026-12-13', 1, 64.2);
INSERT INTO PDInvoiceRow (IDPDInvoice, IDWorker, AmountBase, AmountRef) VALUES
  (401, 1, 20.5, 20.5), (401, 1, 15, 15), (402, 2, 64.2, 64.2);
