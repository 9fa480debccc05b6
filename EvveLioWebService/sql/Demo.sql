-- Rows for a demonstration ledger 01 (the README's examples): user web / secret, client
-- reference 011234X with invoices INV1 and INV2, funder MacquariePacific, SmartOffice vendor 42.
INSERT INTO Registration (OPG, SmartOffice, BankType, QlikSense, Funders) VALUES (1, 1, 0, 0, '6');
INSERT INTO SystemOption (OptionName, OptionValue) VALUES ('LEDGERNUMBER', '1'), ('VERSNO', '4'), ('VERSBUILD', '12'), ('BROKERNAME', 'Demo Brokers'), ('DEFTBILLERCODE', '829');
INSERT INTO SmartOfficeOption (OptionName, OptionValue) VALUES ('VendorID', '42'), ('DefaultClientGroup', '0'), ('DefaultAccountManager', '3'), ('DefaultAssociate', '0');
INSERT INTO SequenceNumber (SequenceNumberID, CurrentValue) VALUES (6, 100), (122, 2000);
INSERT INTO SequenceString (SequenceStringID, CurrentValue, MinValue, MaxValue) VALUES (110, 'SO0000', 'SO0001', 'SO9999');
INSERT INTO wb_User (UserID, UserCode, Password, SecurityLevelID) VALUES (1, 'web', '49322F26DDDA9F39F5C895C4D294AFEB', 5);
INSERT INTO AccountManager (AccountManagerID, Code, Abbrev, Telephone) VALUES (3, 'AM1', 'Alice Manager', '02 9999 0000');
INSERT INTO Client (ClientID, ExternalClientID, AccountManagerID, Code, Name, Address1, City, State, Postcode, FSRAType, PrimaryContactID, UnallocatedCash)
  VALUES (7, 1234, 3, 'ACME', 'Acme Pty Ltd', '1 Main St', 'Sydney', 'NSW', '2000', 1, 11, 0);
INSERT INTO ClientContact (ClientContactID, ClientID, FirstName, LastName, SortOrder) VALUES (11, 7, 'Pat', 'Primary', 1);
INSERT INTO Underwriter (UnderwriterID, Code, Name, ABN, AccountType) VALUES (1, 'UW1', 'First Underwriter', '11 111 111 111', 'N'), (2, 'UW2', 'Second Underwriter', '33 333 333 333', 'N');
INSERT INTO Class (ClassID, FundingClassID) VALUES (1, 27);
INSERT INTO Policy (PolicyID, PolicyHistoryID, ClassID, UnderwriterID, FSRAType) VALUES (1, 1, 1, 1, 1), (2, 2, 1, 2, 1);
INSERT INTO Risk (RiskID, ClientID, SectionID, UnderwriterID, PolicyNumber) VALUES (1, 7, 1, 1, 'POL-1'), (2, 7, 1, 2, 'POL-2');
INSERT INTO Invoice (InvoiceID, PolicyID, InvoiceNumber, InvCategID, InceptionDate, ExpiryDate, InsuredName) VALUES (1, 1, 'INV1', 2, '2026-01-01', '2027-01-01', 'Acme'), (2, 2, 'INV2', 21, '2026-06-01', '2027-01-01', 'Acme');
INSERT INTO RiskTran (RiskTranID, InvoiceID, RiskID, ClientBalance, InvoiceReference) VALUES (1, 1, 1, 110, '1234568291123415'), (2, 2, 2, 55.5, '1234568291123423');
INSERT INTO FundMLFunder (FundMLFunderID, BrokerCode) VALUES (6, 'BRK6');
