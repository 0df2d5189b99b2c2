-- Stand-in for the host framework's database (the host is not to be had): the host's own tables,
-- the dictionary texts of every key the business objects translate, and the other modules' tables
-- and views that their SQL reads, each with just the columns that SQL uses.
CREATE TABLE IF NOT EXISTS SAFOption (Category TEXT COLLATE NOCASE, Name TEXT COLLATE NOCASE, OptValue TEXT);
CREATE TABLE IF NOT EXISTS SAFUserOption (IDUser INTEGER, Category TEXT COLLATE NOCASE, Name TEXT COLLATE NOCASE, OptValue TEXT);
CREATE TABLE IF NOT EXISTS SAFAudit (AuditKind TEXT COLLATE NOCASE, SAFType TEXT COLLATE NOCASE, AuditLevel INTEGER);
CREATE TABLE IF NOT EXISTS SAFLog (ID INTEGER PRIMARY KEY AUTOINCREMENT, LogAction INTEGER, SAFType TEXT, RecordID INTEGER,
  Description TEXT, Code TEXT, LogDate TEXT, UserID INTEGER);
-- Language 0 is the default (English), 1 Estonian (SAFLanguageEnum).
CREATE TABLE IF NOT EXISTS SAFDictionary (Language INTEGER, Name TEXT COLLATE NOCASE, Text TEXT, PRIMARY KEY (Language, Name));
INSERT OR IGNORE INTO SAFDictionary (Language, Name, Text) VALUES
  (0, 'Code', 'Code'),
  (0, 'BankAccNo', 'Bank account number'),
  (0, 'SurName', 'Surname'),
  (0, 'GRBank', 'Bank'),
  (0, 'GRBankAccount', 'Bank accounts'),
  (0, 'Err_MustHaveAValue', ' must have a value'),
  (0, 'Err_ExistsLinkedDoc', 'there are records linked to this one'),
  (0, 'Err_CatName', 'A company already has a category of this name.'),
  (0, 'Err_CatRel', 'Each category of a company must have its own name.'),
  (0, 'Err_JoinPrepayments', 'Joining prepayments failed:'),
  (0, 'Err_NoPrepayments', 'No prepayments were joined.'),
  (0, 'Mes_PrepaymentsJoined', 'Prepayments joined for %1 companies: %2 sales invoices, %3 prepayments.'),
  (1, 'Mes_PrepaymentsJoined', 'Ettemaksud seotud %1 kliendil: %2 müügiarvet ja %3 ettemaksu.');

CREATE TABLE IF NOT EXISTS GRCompanyCatRel (ID INTEGER PRIMARY KEY AUTOINCREMENT, IDGRCompany INTEGER, IDGRCompanyCat INTEGER);
CREATE TABLE IF NOT EXISTS GRCurrency (ID INTEGER PRIMARY KEY AUTOINCREMENT, Code TEXT COLLATE NOCASE);
CREATE TABLE IF NOT EXISTS GRCurrencyRate (IDGRCurrency INTEGER, RateDate TEXT, Rate REAL);
CREATE TABLE IF NOT EXISTS GDocument (ID INTEGER PRIMARY KEY AUTOINCREMENT, RefType TEXT COLLATE NOCASE, DocName TEXT COLLATE NOCASE,
  DocState TEXT COLLATE NOCASE DEFAULT '', DocDate TEXT, SourceDocNo TEXT COLLATE NOCASE DEFAULT '', IDPartner INTEGER,
  IDGRCurrency INTEGER, ExchangeRate REAL DEFAULT 1, ExchangeRateRef REAL DEFAULT 0, IsCertified INTEGER DEFAULT 0,
  IsOutgo INTEGER DEFAULT 0, TotalAmount REAL DEFAULT 0, TotalAmountBase REAL DEFAULT 0, IDBRAccount INTEGER,
  IDGRCompany INTEGER, IDGRDepartment INTEGER, IDDRStore INTEGER, IDGRProject INTEGER, IDWorker INTEGER,
  IDGARegister1 INTEGER, IDGARegister2 INTEGER, IDGARegister3 INTEGER, IDGARegister4 INTEGER, IDGARegister5 INTEGER,
  IDGBRegister1 INTEGER, IDGBRegister2 INTEGER, IDGBRegister3 INTEGER, IDGBRegister4 INTEGER, IDGBRegister5 INTEGER);
CREATE VIEW IF NOT EXISTS VDVoucher AS SELECT * FROM GDocument WHERE RefType = 'VDVoucher';
CREATE VIEW IF NOT EXISTS SDInvoice AS SELECT * FROM GDocument WHERE RefType = 'SDInvoice';
CREATE VIEW IF NOT EXISTS PDInvoice AS SELECT * FROM GDocument WHERE RefType = 'PDInvoice';
CREATE TABLE IF NOT EXISTS VDVoucherRow (ID INTEGER PRIMARY KEY AUTOINCREMENT, IDVDVoucher INTEGER, IDSourceDoc INTEGER,
  IsOutGo INTEGER DEFAULT 0, Amount REAL DEFAULT 0, AmountBase REAL DEFAULT 0, AmountRef REAL DEFAULT 0,
  ApproxDifference REAL DEFAULT 0, ApproxDifferenceBase REAL DEFAULT 0, ApproxDifferenceRef REAL DEFAULT 0,
  DocAmount REAL DEFAULT 0, PAmount REAL DEFAULT 0, IDBRAccount INTEGER, IDGRArticle INTEGER,
  IDGRCompany INTEGER, IDGRDepartment INTEGER, IDDRStore INTEGER, IDGRProject INTEGER, IDWorker INTEGER,
  IDGARegister1 INTEGER, IDGARegister2 INTEGER, IDGARegister3 INTEGER, IDGARegister4 INTEGER, IDGARegister5 INTEGER,
  IDGBRegister1 INTEGER, IDGBRegister2 INTEGER, IDGBRegister3 INTEGER, IDGBRegister4 INTEGER, IDGBRegister5 INTEGER);
CREATE TABLE IF NOT EXISTS Q_Payment (IDSourceDoc INTEGER, AmountBase REAL);
