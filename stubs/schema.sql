-- Stand-in for the host's database: the host tables, with the columns that the library's SQL and
-- objects read and write, in their plainest SQLite form. Documents of every kind are rows of
-- gdocument (RefType tells the kind) and are read and written through views named after their
-- kind; dotted columns such as "OwnerBAcc.GRBank.Code" are the host's related fields.

CREATE TABLE SAFOption (Category TEXT, Name TEXT, OptValue TEXT);
CREATE TABLE SAFUserOption (IDSAFUser INTEGER, Category TEXT, Name TEXT, OptValue TEXT);
CREATE TABLE SAFUser (ID INTEGER PRIMARY KEY, Name TEXT, IDEREmployee INTEGER);
CREATE TABLE SAFLog (ID INTEGER PRIMARY KEY, Action INTEGER, ObjName TEXT, ObjID INTEGER, LogText TEXT, IDSAFUser INTEGER, TS DATETIME);

CREATE TABLE GRCurrency (ID INTEGER PRIMARY KEY, Code TEXT, Name TEXT, FixedRate REAL DEFAULT 0, DivThreshold REAL DEFAULT 0,
  RFixedRate REAL);
CREATE TABLE GRCurValue (ID INTEGER PRIMARY KEY, IDGRCurrency INTEGER, ChangeDate DATETIME, ConversionRate REAL);
CREATE TABLE GRCompany (ID INTEGER PRIMARY KEY, Code TEXT, Name TEXT, RegNo TEXT, Country TEXT, LocationAddr TEXT, RECORD_STATE TEXT DEFAULT 'N');
CREATE TABLE GRBank (ID INTEGER PRIMARY KEY, Code TEXT, Name TEXT, LocationAddr TEXT, CorrespAccount TEXT);
CREATE TABLE GRBankAccount (ID INTEGER PRIMARY KEY, Code TEXT, Name TEXT, BankAccNo TEXT, IBAN TEXT, IDGRBank INTEGER,
  IDGRCompany INTEGER, IDGRCurrency INTEGER, IDBRAccount INTEGER, ReferenceNo TEXT, PayerName TEXT DEFAULT '', ForeignAccount INTEGER DEFAULT 0, IsDefault INTEGER DEFAULT 0,
  ShowInReport INTEGER DEFAULT 0, RECORD_STATE TEXT DEFAULT 'N');
CREATE TABLE EREmployee (ID INTEGER PRIMARY KEY, Code TEXT, Name TEXT, FirstName TEXT, Surname TEXT, Street TEXT,
  Town_County TEXT, PostCode TEXT, Region TEXT);
CREATE TABLE GRCommentType (ID INTEGER PRIMARY KEY, Code TEXT);
CREATE TABLE GRComment (ID INTEGER PRIMARY KEY, IDGRCommentType INTEGER, IDGRCompany INTEGER, Description TEXT);
CREATE TABLE GRArticle (ID INTEGER PRIMARY KEY, Code TEXT, Name TEXT, IDMasterArticle INTEGER);
CREATE TABLE GRTax (ID INTEGER PRIMARY KEY, Code TEXT, IDTaxClass INTEGER);

CREATE TABLE gdocument (ID INTEGER PRIMARY KEY, RefType TEXT, DocState TEXT DEFAULT 'H', BookState TEXT DEFAULT '',
  IsCertified INTEGER DEFAULT 0, IDGRDocType INTEGER, IDGRDocSeries INTEGER, SourceDocNo TEXT, DocName TEXT, DocDate DATETIME,
  DealDate DATETIME, PromptDate DATETIME, IDPartner INTEGER, PartnerName TEXT, PartnerAddr TEXT, Country TEXT,
  IDOwnerBAcc INTEGER, IDPartnerBAcc INTEGER, IDGRCurrency INTEGER, ExchangeRate REAL DEFAULT 1, TotalAmount REAL DEFAULT 0,
  ReferenceNo TEXT, Explanation TEXT, IsOutGo INTEGER DEFAULT 0, PaymentCost TEXT, PaymentBalanceCode INTEGER NOT NULL DEFAULT 0, PaymentType TEXT,
  IDSAFUser INTEGER, IDEREmployee INTEGER, IDWorker INTEGER, IDBRAccount INTEGER, IDGDContract INTEGER, IDSDOrder INTEGER,
  IDDRStore INTEGER, IDGRDepartment INTEGER, IDGRProject INTEGER, IDGARegister1 INTEGER, IDGARegister2 INTEGER,
  IDGARegister3 INTEGER, IDGARegister4 INTEGER, IDGARegister5 INTEGER, IDGBRegister1 INTEGER, IDGBRegister2 INTEGER,
  IDGBRegister3 INTEGER, IDGBRegister4 INTEGER, IDGBRegister5 INTEGER, IDOwner INTEGER, APInvoice INTEGER DEFAULT 0,
  ApproxDifference REAL DEFAULT 0, PayerName TEXT, RECORD_STATE TEXT DEFAULT 'N');
CREATE VIEW SDInvoice AS SELECT * FROM gdocument WHERE RefType='SDInvoice';
CREATE VIEW SDOrder AS SELECT * FROM gdocument WHERE RefType='SDOrder';
CREATE VIEW GDContract AS SELECT * FROM gdocument WHERE RefType='GDContract';
CREATE VIEW PDInvoice AS SELECT * FROM gdocument WHERE RefType='PDInvoice';
CREATE TABLE PDInvoiceRow (ID INTEGER PRIMARY KEY, IDPDInvoice INTEGER, IDWorker INTEGER, AmountBase REAL, AmountRef REAL);
CREATE TABLE SDInvoiceRow (ID INTEGER PRIMARY KEY, IDSDInvoice INTEGER, IDDoc INTEGER, IDGRArticle INTEGER, Amount REAL,
  IDGRProject INTEGER, IDGRDepartment INTEGER, IDDRStore INTEGER, IDGARegister1 INTEGER, IDGARegister2 INTEGER,
  IDGARegister3 INTEGER, IDGARegister4 INTEGER, IDGARegister5 INTEGER, IDGBRegister1 INTEGER, IDGBRegister2 INTEGER,
  IDGBRegister3 INTEGER, IDGBRegister4 INTEGER, IDGBRegister5 INTEGER);
CREATE TABLE SDInvoiceRowPenalty (ID INTEGER PRIMARY KEY, IDSDInvoiceRow INTEGER);
CREATE TABLE GDTax (ID INTEGER PRIMARY KEY, IDGDocument INTEGER, IDGRTax INTEGER, TaxAmount REAL);
CREATE TABLE VDVoucherRow (ID INTEGER PRIMARY KEY, IDVDVoucher INTEGER, IDSourceDoc INTEGER, IDSDInvoiceRow INTEGER,
  Explanation TEXT, Amount REAL, DocAmount REAL, ApproxDifference REAL, IDGRCurrency INTEGER, IDGRCompany INTEGER,
  IDBRAccount INTEGER, IDGRArticle INTEGER, IDGRProject INTEGER, IDGRDepartment INTEGER, IDDRStore INTEGER, IDWorker INTEGER,
  IDGARegister1 INTEGER, IDGARegister2 INTEGER, IDGARegister3 INTEGER, IDGARegister4 INTEGER, IDGARegister5 INTEGER,
  IDGBRegister1 INTEGER, IDGBRegister2 INTEGER, IDGBRegister3 INTEGER, IDGBRegister4 INTEGER, IDGBRegister5 INTEGER);
-- payroll: a report (WPReport) sums document rows (WDocumentRow) per person (WRPerson)
CREATE TABLE WRPerson (ID INTEGER PRIMARY KEY, Code TEXT, IDEREmployee INTEGER, CountryCode TEXT, BankAccNo TEXT, IDGRBank INTEGER,
  AccountOwner TEXT, BankAccNo2 TEXT, IDGRBank2 INTEGER, AccountOwner2 TEXT, IDWRPayHoldback2 INTEGER, BankAccNo3 TEXT,
  IDGRBank3 INTEGER, AccountOwner3 TEXT, IDWRPayHoldback3 INTEGER);
CREATE TABLE WPReport (ID INTEGER PRIMARY KEY, SourceDocNo TEXT, DocDate DATETIME, CurrencyMode TEXT DEFAULT '');
CREATE TABLE WPReportRow (ID INTEGER PRIMARY KEY, IDWPReport INTEGER, IDWRPerson INTEGER, IDWRPayHoldback INTEGER,
  IDWDocumentRow INTEGER, AmountBase REAL, AmountRef REAL);
CREATE TABLE WDocumentRow (ID INTEGER PRIMARY KEY, IDWDocument INTEGER, IDWRPerson INTEGER, IDWRPayHoldback INTEGER,
  IDVDVoucherRow INTEGER, SentTS DATETIME, Amount REAL, IDWorker INTEGER, IDGRDepartment INTEGER, IDGRProject INTEGER,
  IDGRArticle INTEGER, IDGRCompany INTEGER, IDDRStore INTEGER, IDBRAccount INTEGER, IDInterimAccount INTEGER,
  IDExpenseAccount INTEGER, IDWRIncome INTEGER, IDWROECD INTEGER, IDGARegister1 INTEGER, IDGARegister2 INTEGER,
  IDGARegister3 INTEGER, IDGARegister4 INTEGER, IDGARegister5 INTEGER, IDGBRegister1 INTEGER, IDGBRegister2 INTEGER,
  IDGBRegister3 INTEGER, IDGBRegister4 INTEGER, IDGBRegister5 INTEGER);
CREATE TABLE GDocRel (ID INTEGER PRIMARY KEY, IDPrevDoc INTEGER, IDNextDoc INTEGER);
CREATE TABLE bbooking (ID INTEGER PRIMARY KEY, IDDoc INTEGER, Amount REAL);

CREATE VIEW VDBank AS SELECT D.ID, D.RefType, D.DocState, D.BookState, D.IsCertified, D.IDGRDocType, D.IDGRDocSeries,
  D.SourceDocNo, D.DocName, D.DocDate, D.DealDate, D.PromptDate, D.IDPartner, D.PartnerName, D.PartnerAddr, D.Country,
  D.IDOwnerBAcc, D.IDPartnerBAcc, D.IDGRCurrency, D.ExchangeRate, D.ReferenceNo, D.Explanation, D.IsOutGo, D.PaymentCost,
  D.PaymentBalanceCode, D.PaymentType, D.IDSAFUser, D.IDEREmployee, D.IDWorker, D.IDBRAccount, D.IDGDContract, D.IDDRStore,
  D.IDGRDepartment, D.IDGRProject, D.IDGARegister1, D.IDGARegister2, D.IDGARegister3, D.IDGARegister4, D.IDGARegister5,
  D.IDGBRegister1, D.IDGBRegister2, D.IDGBRegister3, D.IDGBRegister4, D.IDGBRegister5, D.RECORD_STATE,
  -- a voucher with rows totals its rows, as the host's posting does
  ifnull((SELECT SUM(R.Amount) FROM VDVoucherRow R WHERE R.IDVDVoucher=D.ID), D.TotalAmount) AS TotalAmount,
  OB.BankAccNo AS "OwnerBAcc.BankAccNo", OB.Code AS "OwnerBAcc.Code", OK.Code AS "OwnerBAcc.GRBank.Code",
  OK.CorrespAccount AS "OwnerBAcc.GRBank.CorrespAccount",
  PB.BankAccNo AS "PartnerBAcc.BankAccNo", PB.Code AS "PartnerBAcc.Code", PB.ForeignAccount AS "PartnerBAcc.ForeignAccount",
  PK.Code AS "PartnerBAcc.GRBank.Code", PK.Name AS "PartnerBAcc.GRBank.Name", PK.LocationAddr AS "PartnerBAcc.GRBank.LocationAddr",
  PK.CorrespAccount AS "PartnerBAcc.GRBank.CorrespAccount",
  P.Code AS "Partner.Code", P.Name AS "Partner.Name", P.Country AS "Partner.Country", P.LocationAddr AS "Partner.LocationAddr",
  C.Code AS "GRCurrency.Code"
  FROM gdocument D LEFT JOIN GRBankAccount OB ON OB.ID=D.IDOwnerBAcc LEFT JOIN GRBank OK ON OK.ID=OB.IDGRBank
  LEFT JOIN GRBankAccount PB ON PB.ID=D.IDPartnerBAcc LEFT JOIN GRBank PK ON PK.ID=PB.IDGRBank
  LEFT JOIN GRCompany P ON P.ID=D.IDPartner LEFT JOIN GRCurrency C ON C.ID=D.IDGRCurrency
  WHERE D.RefType='VDBank';
CREATE VIEW VDVoucher AS SELECT * FROM VDBank;
-- a voucher's row with its partner's name and address, written back to the voucher
CREATE VIEW L_VDVoucher AS SELECT ID, ID AS IDRef, PartnerName, PartnerAddr FROM gdocument WHERE RefType='VDBank';
CREATE TRIGGER L_VDVoucher_Update INSTEAD OF UPDATE ON L_VDVoucher BEGIN
  UPDATE gdocument SET PartnerName=NEW.PartnerName, PartnerAddr=NEW.PartnerAddr WHERE ID=OLD.ID;
END;

CREATE TRIGGER VDBank_Insert INSTEAD OF INSERT ON VDBank BEGIN
  INSERT INTO gdocument (ID, RefType, DocState, IDGRDocType, IDGRDocSeries, SourceDocNo, DocName, DocDate, DealDate, IDPartner,
    PartnerName, PartnerAddr, IDOwnerBAcc, IDPartnerBAcc, IDGRCurrency, ExchangeRate, TotalAmount, ReferenceNo, Explanation,
    IsOutGo, IDSAFUser, IDEREmployee, IDWorker, IDBRAccount, IDGDContract, IDDRStore, IDGRDepartment, IDGRProject,
    IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5,
    IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5)
  VALUES (NEW.ID, 'VDBank', ifnull(NEW.DocState, 'H'), NEW.IDGRDocType, NEW.IDGRDocSeries, NEW.SourceDocNo, NEW.DocName,
    NEW.DocDate, NEW.DealDate, NEW.IDPartner, NEW.PartnerName, NEW.PartnerAddr, NEW.IDOwnerBAcc, NEW.IDPartnerBAcc,
    NEW.IDGRCurrency, ifnull(NEW.ExchangeRate, 1), ifnull(NEW.TotalAmount, 0), NEW.ReferenceNo, NEW.Explanation,
    ifnull(NEW.IsOutGo, 0), NEW.IDSAFUser, NEW.IDEREmployee, NEW.IDWorker, NEW.IDBRAccount, NEW.IDGDContract, NEW.IDDRStore,
    NEW.IDGRDepartment, NEW.IDGRProject, NEW.IDGARegister1, NEW.IDGARegister2, NEW.IDGARegister3, NEW.IDGARegister4,
    NEW.IDGARegister5, NEW.IDGBRegister1, NEW.IDGBRegister2, NEW.IDGBRegister3, NEW.IDGBRegister4, NEW.IDGBRegister5);
END;
CREATE TRIGGER VDBank_Update INSTEAD OF UPDATE ON VDBank BEGIN
  UPDATE gdocument SET DocState=NEW.DocState, SourceDocNo=NEW.SourceDocNo, DocDate=NEW.DocDate, IDPartner=NEW.IDPartner,
    PartnerName=NEW.PartnerName, IDOwnerBAcc=NEW.IDOwnerBAcc, IDPartnerBAcc=NEW.IDPartnerBAcc, IDGRCurrency=NEW.IDGRCurrency,
    ExchangeRate=NEW.ExchangeRate, TotalAmount=NEW.TotalAmount, ReferenceNo=NEW.ReferenceNo, Explanation=NEW.Explanation,
    IDBRAccount=NEW.IDBRAccount, IDGDContract=NEW.IDGDContract
  WHERE ID=OLD.ID;
END;

CREATE TABLE VPTelebank (ID INTEGER PRIMARY KEY AUTOINCREMENT, IDSAFUser INTEGER);
CREATE TABLE vptelebankrow (ID INTEGER PRIMARY KEY, idvptelebank INTEGER, idsafbtransaction INTEGER, idgrcurrency INTEGER,
  idgrbankaccount INTEGER);
CREATE TABLE SAFBTransaction (ID INTEGER PRIMARY KEY, MsgId TEXT, StmtId TEXT, OwnerAcc TEXT, OwnerAccCurrency TEXT,
  EntryReference TEXT, Amount REAL, Currency TEXT, CD TEXT, Reversal INTEGER, BookingDate DATETIME, AccServicerReference TEXT,
  DomainCode TEXT, DomainFamilyCode TEXT, DomainSubFamilyCode TEXT, PropCode TEXT, Issuer TEXT, InstructionId TEXT,
  PropRefType TEXT, PropReference TEXT, InstructedAmount REAL, InstructedCurrency TEXT, TranAmount REAL, TranCurrency TEXT,
  PartnerName TEXT, PartnerIdentity TEXT, PartnerAcc TEXT, PartnerBIC TEXT, Explanation TEXT, PartnerAddress TEXT,
  Reference TEXT, Filename TEXT, TS DATETIME, DocDate DATETIME, IDGDocument INTEGER, idvptelebank INTEGER);
CREATE VIEW Q_SAFBTransaction AS SELECT T.ID, C.ID AS IDGRCurrency, A.ID AS IDGRBankAccount
  FROM SAFBTransaction T LEFT JOIN GRCurrency C ON C.Code=T.Currency LEFT JOIN GRBankAccount A ON A.BankAccNo=T.OwnerAcc;
