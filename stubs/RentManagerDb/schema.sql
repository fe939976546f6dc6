-- Stand-in schema of the Rent Manager database (MySQL dialect), loaded into MariaDB by scripts/start-mariadb.sh.
-- It holds only the tables and columns that RenriBex's MySQLHelper.GetDataTable queries read (Bill, Charge,
-- CreditCard, CreditCardTransaction(Detail), History, Inspection, Invoice, Leases, MakeReady, Project,
-- ServiceManager*, Units, Vendor), plus the main fields of the tables read with SELECT *. Names are lower case;
-- the server runs with lower_case_table_names=1 because the queries spell the same table in several cases.
-- Tests fill the tables themselves.

CREATE TABLE IF NOT EXISTS accounts (
    AccountID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    AccountType INT NOT NULL DEFAULT 1,            -- 1 tenant, 2 prospect-type accounts as the queries use them
    Name VARCHAR(255) NULL,
    FirstName VARCHAR(100) NULL,
    LastName VARCHAR(100) NULL
);

CREATE TABLE IF NOT EXISTS entities (              -- properties
    EntityID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Name VARCHAR(255) NULL,
    ShortName VARCHAR(100) NULL,
    IsActive TINYINT(1) NOT NULL DEFAULT 1
);

CREATE TABLE IF NOT EXISTS properties (
    PropertyID INT NOT NULL PRIMARY KEY,
    PropertyType INT NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS subentities (           -- units
    SubEntityID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    EntityID INT NOT NULL,
    Name VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS leases (
    LeaseID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CustomerID INT NOT NULL,
    PropertyID INT NULL,
    UnitID INT NULL,
    MoveInDate DATE NULL,
    MoveOutDate DATE NULL
);

CREATE TABLE IF NOT EXISTS leaserenewals (
    LeaseRenewalID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    ParentLeaseID INT NOT NULL,
    StartDate DATE NULL,
    EndDate DATE NULL
);

CREATE TABLE IF NOT EXISTS marketrent (
    MarketRentID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    UnitID INT NOT NULL,
    Amount DECIMAL(12,2) NOT NULL DEFAULT 0,
    FromDate DATE NULL,
    ToDate DATE NULL
);

CREATE TABLE IF NOT EXISTS chargetypes (
    ChargeTypeID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Name VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS charges (
    ChargeID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    AccountID INT NOT NULL,
    AccountType INT NULL,
    PropertyID INT NULL,
    UnitID INT NULL,
    ChargeTypeID INT NULL,
    Amount DECIMAL(12,2) NOT NULL DEFAULT 0,
    AmountAllocated DECIMAL(12,2) NOT NULL DEFAULT 0,
    Comment VARCHAR(255) NULL,
    TransactionDate DATE NULL
);

CREATE TABLE IF NOT EXISTS recurringcharges (
    RecurringChargeID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    EntityTypeID INT NOT NULL,
    EntityKeyID INT NOT NULL,
    ChargeTypeID INT NULL,
    Amount DECIMAL(12,2) NOT NULL DEFAULT 0,
    FromDate DATE NULL,
    ToDate DATE NULL
);

CREATE TABLE IF NOT EXISTS bills (
    BillID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    PayeeAccountID INT NOT NULL,
    BillDate DATE NULL,
    PostDate DATE NULL,
    DueDate DATE NULL,
    Amount DECIMAL(12,2) NOT NULL DEFAULT 0,
    Reference VARCHAR(100) NULL,
    Comment VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS invoices (
    InvoiceID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    AccountID INT NULL,
    PropertyID INT NULL,
    InvoiceDate DATE NULL,
    DueDate DATE NULL,
    Comment VARCHAR(255) NULL,
    SubTotal DECIMAL(12,2) NOT NULL DEFAULT 0,
    TotalAmount DECIMAL(12,2) NOT NULL DEFAULT 0,
    TermID INT NULL
);

CREATE TABLE IF NOT EXISTS glaccounts (
    GLAccountID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Name VARCHAR(255) NULL,
    Reference VARCHAR(100) NULL,
    GLAccountTypeID INT NULL,
    ParentGLAccountID INT NULL
);

CREATE TABLE IF NOT EXISTS reconciles (
    ReconcileID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    BankID INT NOT NULL,
    ReconcileDate DATE NULL
);

CREATE TABLE IF NOT EXISTS checks (
    CheckID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    BankID INT NOT NULL,
    PayeeAccountID INT NULL,
    ReconcileID INT NULL,
    TransactionDate DATE NULL
);

CREATE TABLE IF NOT EXISTS checkdetails (
    CheckDetailID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CheckID INT NOT NULL,
    EntityID INT NULL,
    SubEntityID INT NULL,
    CashDebitID INT NULL,
    CashCreditID INT NULL,
    Amount DECIMAL(12,2) NOT NULL DEFAULT 0,
    Comment VARCHAR(255) NULL,
    IsDebitCreditSwitched TINYINT(1) NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS creditcardtransactions (
    CreditCardTransactionID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CreditCardID INT NOT NULL,                     -- the credit card's GL account
    PayeeAccountID INT NULL,
    ReconcileID INT NULL,
    TransactionDate DATE NULL,
    Reference VARCHAR(100) NULL,
    Comment VARCHAR(255) NULL,
    Amount DECIMAL(12,2) NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS creditcardtransactiondetails (
    CreditCardTransactionDetailID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CreditCardTransactionID INT NOT NULL,
    GLAccountID INT NULL,
    EntityID INT NULL,
    SubEntityID INT NULL,
    Amount DECIMAL(12,2) NOT NULL DEFAULT 0,
    Comment VARCHAR(255) NULL,
    Is1099 TINYINT(1) NOT NULL DEFAULT 0,
    IsDebitCreditSwitched TINYINT(1) NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS ownercontracts (
    OwnerContractID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    OwnerID INT NOT NULL,
    PropertyID INT NOT NULL,
    Percentage DECIMAL(9,4) NOT NULL DEFAULT 100,
    ContractFrom DATE NULL,
    ContractTo DATE NULL
);

CREATE TABLE IF NOT EXISTS vendors (
    VendorID INT NOT NULL PRIMARY KEY,             -- the vendor's AccountID
    Is1099 TINYINT(1) NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS contacts (
    ContactID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    EntityKeyID INT NOT NULL,
    NameFirst VARCHAR(100) NULL,
    NameLast VARCHAR(100) NULL,
    Email VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS phonenumbers (
    PhoneNumberID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    EntityTypeID INT NOT NULL,
    EntityKeyID INT NOT NULL,
    PhoneNumber VARCHAR(50) NULL,
    StrippedPhoneNumber VARCHAR(50) NULL,
    IsPrimary TINYINT(1) NOT NULL DEFAULT 0,
    IsTextReady TINYINT(1) NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS userdefinedvalues (
    UserDefinedValueID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    UserDefinedFieldID INT NOT NULL,
    EntityKeyID INT NOT NULL,
    UDFValue VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS users (
    UserID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    UserName VARCHAR(100) NULL,
    FirstName VARCHAR(100) NULL,
    LastName VARCHAR(100) NULL,
    Email VARCHAR(255) NULL,
    IsActive TINYINT(1) NOT NULL DEFAULT 1,
    IsGroup TINYINT(1) NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS userroles (
    UserRoleID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    UserID INT NOT NULL,
    RoleID INT NOT NULL
);

CREATE TABLE IF NOT EXISTS history (
    HistoryID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    EntityTypeID INT NOT NULL,                     -- 22 is a service issue in the queries
    EntityKeyID INT NOT NULL,
    HistoryCategoryID INT NULL,
    HistoryDate DATETIME NULL,
    NoteText TEXT NULL,
    FileID INT NULL,
    CreateUserID INT NULL
);

CREATE TABLE IF NOT EXISTS historyattachments (
    HistoryAttachmentID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    HistoryID INT NOT NULL,
    FileID INT NULL
);

CREATE TABLE IF NOT EXISTS servicemanagercategories (
    ServiceManagerCategoryID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Name VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS servicemanagerstatuses (
    ServiceManagerStatusID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Name VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS servicemanagerpriorities (
    ServiceManagerPriorityID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Name VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS servicemanagerprojects (
    ServiceManagerProjectID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Name VARCHAR(255) NULL,
    IsClosed TINYINT(1) NOT NULL DEFAULT 0,
    CreateDate DATETIME NULL
);

CREATE TABLE IF NOT EXISTS servicemanagerissues (
    ServiceManagerIssueID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Title VARCHAR(255) NULL,
    Description TEXT NULL,
    IsClosed TINYINT(1) NOT NULL DEFAULT 0,
    EntityID INT NULL,                             -- property
    SubEntityID INT NULL,                          -- unit
    AccountID INT NULL,                            -- tenant
    PayeeAccountID INT NULL,                       -- vendor
    AssignedToUserID INT NULL,
    ServiceManagerCategoryID INT NULL,
    ServiceManagerStatusID INT NULL,
    ServiceManagerPriorityID INT NULL,
    ServiceManagerProjectID INT NULL,
    AssignedOpenDate DATETIME NULL,
    AssignedClosedDate DATETIME NULL,
    ScheduledDate DATETIME NULL,
    DueDate DATETIME NULL,
    CloseDate DATETIME NULL
);

CREATE TABLE IF NOT EXISTS servicemanageritems (    -- work order lines
    ServiceManagerItemID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    ServiceManagerIssueID INT NOT NULL,
    VendorID INT NULL,
    Description VARCHAR(255) NULL,
    Quantity DECIMAL(12,2) NOT NULL DEFAULT 1,
    Cost DECIMAL(12,2) NOT NULL DEFAULT 0,
    Price DECIMAL(12,2) NOT NULL DEFAULT 0,
    CreateDate DATETIME NULL
);

CREATE TABLE IF NOT EXISTS servicemanagertechtimes (
    ServiceManagerTechTimeID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    ServiceManagerIssueID INT NOT NULL,
    UserID INT NOT NULL,
    CheckInTime DATETIME NULL,
    CheckOutTime DATETIME NULL,
    Hours DECIMAL(9,2) NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS makereadyactions (
    MakeReadyActionID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Name VARCHAR(255) NULL,
    SortOrder INT NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS makereadyposts (
    MakeReadyPostID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    UnitID INT NOT NULL,
    LeaseID INT NULL,
    StartDate DATE NULL,
    CompletionDate DATE NULL
);

CREATE TABLE IF NOT EXISTS makereadypostitems (
    MakeReadyPostItemID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    MakeReadyPostID INT NOT NULL,
    MakeReadyActionID INT NULL,
    MakeReadyTemplateItemID INT NULL,
    InspectionID INT NULL,
    ServiceIssueID INT NULL
);

CREATE TABLE IF NOT EXISTS inspectionstatuses (
    InspectionStatusID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Name VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS inspectiontypes (
    InspectionTypeID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Name VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS inspections (
    InspectionID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Description VARCHAR(255) NULL,
    InspectorID INT NULL,
    InspectionStatusID INT NULL,
    InspectionTypeID INT NULL,
    ScheduledDate DATETIME NULL,
    InspectionDate DATETIME NULL,
    CompletionDate DATETIME NULL,
    Notes TEXT NULL
);

CREATE TABLE IF NOT EXISTS inspectionareas (
    InspectionAreaID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    InspectionID INT NOT NULL,
    Name VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS inspectionareaitems (
    InspectionAreaItemID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    InspectionAreaID INT NOT NULL,
    Name VARCHAR(255) NULL,
    Status VARCHAR(100) NULL,
    StatusIsActionItem TINYINT(1) NOT NULL DEFAULT 0,
    Note TEXT NULL
);

CREATE TABLE IF NOT EXISTS inspectionareaitemmedia (
    InspectionAreaItemMediaID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    InspectionAreaItemID INT NOT NULL,
    FileID INT NULL
);
