-- The ledger schema: every table and column that the web services read or write.
-- Runs on SQL Server and through the SQL Server stand-in (stubs/SqlServer).
CREATE TABLE Registration (OPG int NULL, SmartOffice int NULL, BankType int NULL, QlikSense int NULL, Funders nvarchar(100) NULL);
CREATE TABLE SystemOption (OptionName nvarchar(50) NOT NULL PRIMARY KEY, OptionValue nvarchar(255) NULL);
CREATE TABLE SmartOfficeOption (OptionName nvarchar(50) NOT NULL PRIMARY KEY, OptionValue nvarchar(255) NULL);
CREATE TABLE SequenceNumber (SequenceNumberID int NOT NULL PRIMARY KEY, CurrentValue int NOT NULL);
CREATE TABLE SequenceString (SequenceStringID int NOT NULL PRIMARY KEY, CurrentValue nvarchar(20) NOT NULL, MinValue nvarchar(20) NOT NULL, MaxValue nvarchar(20) NOT NULL);
CREATE TABLE wb_User (UserID int NOT NULL PRIMARY KEY, UserCode nvarchar(50) NOT NULL, Password nvarchar(50) NULL, PasswordHash varbinary(64) NULL, Salt varbinary(64) NULL, SecurityLevelID int NOT NULL);
CREATE TABLE AuditLog (LogID int IDENTITY(1,1) NOT NULL PRIMARY KEY, UserID int NULL, TimeLoaded datetime NULL, TypeID int NULL, TableName nvarchar(50) NULL, FieldName nvarchar(255) NULL, ParentID int NULL);
CREATE TABLE ClientGroup (ClientGroupID int NOT NULL PRIMARY KEY, Code nvarchar(10) NULL);
CREATE TABLE SubInter (SubInterID int NOT NULL PRIMARY KEY, Code nvarchar(10) NULL, Abbrev nvarchar(50) NULL);
CREATE TABLE AccountManager (AccountManagerID int NOT NULL PRIMARY KEY, Code nvarchar(10) NULL, Abbrev nvarchar(50) NULL, Description nvarchar(50) NULL, BranchID int NULL, AMGroupID int NULL, JobTitle nvarchar(50) NULL, Qualifications nvarchar(100) NULL, Telephone nvarchar(50) NULL, Fax nvarchar(50) NULL, Email nvarchar(100) NULL);
CREATE TABLE Client (ClientID int NOT NULL PRIMARY KEY, ExternalClientID int NULL, SubInterID int NULL, AccountManagerID int NULL, ClientGroupID int NULL,
  Code nvarchar(10) NULL, Name nvarchar(50) NULL, Address1 nvarchar(50) NULL, Address2 nvarchar(50) NULL, City nvarchar(50) NULL, State nvarchar(10) NULL, Postcode nvarchar(8) NULL, Country nvarchar(50) NULL,
  AltAddress1 nvarchar(50) NULL, AltAddress2 nvarchar(50) NULL, AltCity nvarchar(50) NULL, AltState nvarchar(10) NULL, AltPostcode nvarchar(8) NULL, AltCountry nvarchar(50) NULL,
  Telephone nvarchar(50) NULL, Fax nvarchar(50) NULL, Email nvarchar(100) NULL, WebAddress nvarchar(100) NULL, RegisteredName nvarchar(50) NULL, ABN nvarchar(20) NULL,
  CrossRefClientID int NULL, Activity int NULL, Archivable bit NULL, BusinessCodeID int NULL, FSRAType int NULL, LOADate datetime NULL, LOEDate datetime NULL, ASICType int NULL, Marketing bit NULL,
  ContactByTelephone bit NULL, TelephoneContact nvarchar(50) NULL, ContactByMail bit NULL, MailContact nvarchar(50) NULL, ContactByEmail bit NULL, EmailContact nvarchar(50) NULL,
  ContactByFax int NULL, FaxContact nvarchar(50) NULL, ContactBySMS bit NULL, ContactSMS nvarchar(50) NULL, ElectronicDeliveryDate datetime NULL,
  PrimaryContactID int NULL, UnallocatedCash money NULL, UpdateQlikSense bit NULL, Username nvarchar(50) NULL, LastModified datetime NULL, Creator nvarchar(50) NULL, CreatedDate datetime NULL,
  NabEftAccount nvarchar(50) NULL, ClientReference nvarchar(50) NULL, ImputedTaxCredit decimal(18,2) NULL, CopyToAltAddress bit NULL, IsPayGstToLloyds bit NULL);
CREATE TABLE ClientExternalIDUnused (ExternalClientID int NOT NULL PRIMARY KEY);
CREATE TABLE ClientContact (ClientContactID int NOT NULL PRIMARY KEY, ClientID int NOT NULL, Title nvarchar(10) NULL, FirstName nvarchar(50) NULL, LastName nvarchar(20) NULL, JobTitle nvarchar(50) NULL,
  Telephone nvarchar(20) NULL, Fax nvarchar(20) NULL, Mobile nvarchar(20) NULL, Email nvarchar(50) NULL, Comment nvarchar(255) NULL, DateOfBirth datetime NULL, SortOrder int NULL);
CREATE TABLE ClientBankAccount (ClientID int NOT NULL PRIMARY KEY, BSBNumber nvarchar(6) NULL, AccountNumber nvarchar(15) NULL, AccountName nvarchar(32) NULL);
CREATE TABLE ClientFSG (ClientFSGID int NOT NULL PRIMARY KEY, ClientID int NOT NULL, FSGDate datetime NULL, Version nvarchar(20) NULL);
CREATE TABLE ClientPrivacy (ClientPrivacyID int NOT NULL PRIMARY KEY, ClientID int NOT NULL, PrivacyDate datetime NULL, Version nvarchar(20) NULL);
CREATE TABLE SmartOfficeClient (ID int NOT NULL PRIMARY KEY, ClientID int NOT NULL, SmartOfficeClientRef nvarchar(50) NULL);
CREATE TABLE SmartOfficeClientContact (ID int NOT NULL PRIMARY KEY, ClientContactID int NOT NULL, SmartOfficeContactRef nvarchar(50) NULL);
CREATE TABLE Underwriter (UnderwriterID int NOT NULL PRIMARY KEY, Code nvarchar(10) NULL, Name nvarchar(50) NULL, ABN nvarchar(20) NULL, AccountType nvarchar(1) NULL);
CREATE TABLE Class (ClassID int NOT NULL PRIMARY KEY, FundingClassID int NULL);
CREATE TABLE Policy (PolicyID int NOT NULL PRIMARY KEY, PolicyHistoryID int NULL, ClassID int NULL, UnderwriterID int NULL, FSRAType int NULL);
CREATE TABLE Invoice (InvoiceID int NOT NULL PRIMARY KEY, PolicyID int NULL, InvoiceNumber nvarchar(20) NULL, InvCategID int NULL, InceptionDate datetime NULL, ExpiryDate datetime NULL, InsuredName nvarchar(100) NULL, CancelledBy int NULL);
CREATE TABLE Risk (RiskID int NOT NULL PRIMARY KEY, ClientID int NULL, SectionID int NULL, UnderwriterID int NULL, PolicyNumber nvarchar(50) NULL);
CREATE TABLE RiskTran (RiskTranID int NOT NULL PRIMARY KEY, InvoiceID int NULL, RiskID int NULL, ClientBalance money NULL, InvoiceReference nvarchar(50) NULL,
  Base money NULL, BaseTax money NULL, EQC money NULL, EQCTax money NULL, Fire money NULL, FireTax money NULL, CommissionCEQ money NULL, CommissionCEQTax money NULL,
  Stamp money NULL, StampTax money NULL, CompanyEQ money NULL, CompanyEQTax money NULL, UnderwriterLevy money NULL, UnderwriterLevyTax money NULL, Special money NULL, SpecialTax money NULL,
  Admin money NULL, AdminTax money NULL, Commission money NULL, CommissionTax money NULL, PrimaryAssociateCommission money NULL, PrimaryAssociateCommissionTax money NULL,
  SecondaryAssociateCommission money NULL, SecondaryAssociateCommissionTax money NULL, BaseOverseasTax money NULL, FireOverseasTax money NULL, Pwc money NULL, Ipt money NULL);
CREATE TABLE FundMLFunder (FundMLFunderID int NOT NULL PRIMARY KEY, BrokerCode nvarchar(20) NULL);
CREATE TABLE FundMLInvoice (InvoiceID int NOT NULL, ClientID int NOT NULL, UnderwriterID int NOT NULL, UniqueID nvarchar(50) NOT NULL, PRIMARY KEY (InvoiceID, ClientID, UnderwriterID));
CREATE TABLE FundMLInvoiceStatus (InvoiceID int NOT NULL, ClientID int NOT NULL, FunderCode nvarchar(20) NOT NULL, LoanNumber nvarchar(50) NULL, PRIMARY KEY (InvoiceID, ClientID, FunderCode));
