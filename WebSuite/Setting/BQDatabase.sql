-- BQDatabase.sql: the product's SQL Server database schema (T-SQL), the tables and columns that the code's SQL reads or writes.

CREATE TABLE Employee (
    EmployeeID nvarchar(50) NOT NULL PRIMARY KEY,
    EmpFName nvarchar(50) NULL,
    EmpLName nvarchar(50) NULL,
    EmpEmail nvarchar(100) NULL,
    EmpTitle nvarchar(50) NULL,
    EmpBillRate money NULL,
    EmpCostRate money NULL,
    Status nvarchar(20) NULL,
    BQUser smallint NULL,
    IsSub smallint NULL,
    AutoApproveExpense smallint NULL,
    HasLinkedFiles smallint NULL,
    LastUpdated datetime NULL
);

CREATE TABLE WebUsers (
    EmployeeID nvarchar(50) NULL,
    Misc1 nvarchar(50) NULL,
    Password nvarchar(255) NULL
);

CREATE TABLE EmployeeGroup (
    EGID nvarchar(50) NOT NULL PRIMARY KEY,
    EGName nvarchar(100) NULL,
    isInactive smallint NULL
);

CREATE TABLE EmployeeGroupDetail (
    EGID nvarchar(50) NULL,
    EmployeeID nvarchar(50) NULL
);

CREATE TABLE Project (
    ProjectID nvarchar(50) NOT NULL PRIMARY KEY,
    ProjectName nvarchar(100) NULL,
    ClientID nvarchar(50) NULL,
    ProjectStreet nvarchar(100) NULL,
    ProjectZip nvarchar(20) NULL,
    ProjectStatus nvarchar(20) NULL,
    EmployeeID nvarchar(50) NULL,
    BudgetID nvarchar(50) NULL,
    Use_EmpfromBudgetOnly smallint NULL,
    TEMemoRequired smallint NULL,
    AutoApproveEL smallint NULL,
    HasLinkedFiles smallint NULL,
    LastUpdated datetime NULL
);

CREATE TABLE Activity (
    ActivityID nvarchar(50) NOT NULL PRIMARY KEY,
    ActivityDescription nvarchar(255) NULL,
    ActivityBillable smallint NULL,
    IsInActive smallint NULL,
    HasLinkedFiles smallint NULL,
    LastUpdated datetime NULL
);

CREATE TABLE Expense (
    ExpID nvarchar(50) NOT NULL PRIMARY KEY,
    ExpDescription nvarchar(255) NULL,
    ExpBillable smallint NULL,
    ExpCost money NULL,
    ExpMarkUp decimal(18,4) NULL,
    Reimbursable smallint NULL,
    Tax1_Rate decimal(18,4) NULL,
    Tax2_Rate decimal(18,4) NULL,
    Tax3_Rate decimal(18,4) NULL,
    Exp_Memo ntext NULL,
    Other1 nvarchar(255) NULL,
    Other2 nvarchar(255) NULL,
    Other3 nvarchar(255) NULL,
    IsInActive smallint NULL,
    HasLinkedFiles smallint NULL,
    LastUpdated datetime NULL
);

CREATE TABLE EmployeeControl (
    EmployeeID nvarchar(50) NULL,
    ControlID nvarchar(50) NULL,
    ControlType int NULL,
    Billable smallint NULL
);

CREATE TABLE ProjectControl (
    ProjectID nvarchar(50) NULL,
    ControlID nvarchar(50) NULL,
    ControlType int NULL,
    Billable smallint NULL,
    Classification nvarchar(50) NULL
);

CREATE TABLE TimeEntry (
    TEID uniqueidentifier NOT NULL PRIMARY KEY,
    EmployeeID nvarchar(50) NULL,
    ProjectID nvarchar(50) NULL,
    ActivityID nvarchar(50) NULL,
    TEDate datetime NULL,
    TEHours decimal(18,4) NULL,
    aHours decimal(18,4) NULL,
    TEDescription nvarchar(255) NULL,
    TEMemo ntext NULL,
    TEBill smallint NULL,
    TEOT smallint NULL,
    TEPosted smallint NULL,
    TEBillStatus nvarchar(10) NULL,
    ApprovalStatus int NULL,
    TEBillRate money NULL,
    TETax1 decimal(18,4) NULL,
    TETax2 decimal(18,4) NULL,
    TETax3 decimal(18,4) NULL,
    TransactionID uniqueidentifier NULL,
    VendorBillID uniqueidentifier NULL,
    HasLinkedFiles smallint NULL,
    LastUpdated datetime NULL
);

CREATE TABLE ExpenseLog (
    ELID uniqueidentifier NOT NULL PRIMARY KEY,
    EmployeeID nvarchar(50) NULL,
    ProjectID nvarchar(50) NULL,
    ExpID nvarchar(50) NULL,
    ELDate datetime NULL,
    ELUnits decimal(18,4) NULL,
    ELCost money NULL,
    ELCostAmt money NULL,
    ELMarkup decimal(18,4) NULL,
    ELChgAmt money NULL,
    ELDescription nvarchar(255) NULL,
    ELMemo ntext NULL,
    ELMemoFlag smallint NULL,
    ELBillable smallint NULL,
    ELPosted smallint NULL,
    ELBilled nvarchar(10) NULL,
    Reimbursable smallint NULL,
    ApprovalStatus int NULL,
    TransactionID uniqueidentifier NULL,
    VendorBillID uniqueidentifier NULL,
    HasLinkedFiles smallint NULL,
    LastUpdated datetime NULL,
    ApprovedBy nvarchar(50) NULL,
    ELTax1 decimal(18,4) NULL,
    ELTax2 decimal(18,4) NULL,
    ELTax3 decimal(18,4) NULL,
    ShowMemoOnJournal smallint NULL,
    ShowMemoOnInvoice smallint NULL,
    Other1 nvarchar(255) NULL,
    Other2 nvarchar(255) NULL,
    Other3 nvarchar(255) NULL,
    IsSub smallint NULL
);

CREATE TABLE BudgetExpense (
    BudgetID nvarchar(50) NULL,
    EmployeeID nvarchar(50) NULL,
    EGID nvarchar(50) NULL
);

CREATE TABLE TransactionTable (
    TransactionID uniqueidentifier NOT NULL PRIMARY KEY,
    ProjectID nvarchar(50) NULL,
    InvoiceDate datetime NULL,
    TransactionInvNum int NULL,
    TransactionInvBillAmt money NULL,
    InvRetainerAmtApplied money NULL,
    PayID uniqueidentifier NULL,
    TransactionPayAmtApplied money NULL,
    HasLinkedFiles smallint NULL
);

CREATE TABLE Payment (
    PayID uniqueidentifier NOT NULL PRIMARY KEY,
    PayDate datetime NULL,
    PayMethod nvarchar(10) NULL,
    HasLinkedFiles smallint NULL
);

CREATE TABLE PurchaseOrder (
    POID uniqueidentifier NOT NULL PRIMARY KEY,
    PONumber nvarchar(50) NULL,
    VendorID nvarchar(50) NULL,
    ClientID nvarchar(50) NULL,
    PODate datetime NULL,
    HasLinkedFiles smallint NULL
);

CREATE TABLE PurchaseOrderDetail (
    PODetailID uniqueidentifier NOT NULL PRIMARY KEY,
    POID uniqueidentifier NULL,
    ProjectID nvarchar(50) NULL,
    Units decimal(18,4) NULL,
    Rate money NULL
);

CREATE TABLE PurchaseOrderReceived (
    PODetailID uniqueidentifier NULL,
    UnitsReceived decimal(18,4) NULL
);

CREATE TABLE VendorBill (
    VendorBillID uniqueidentifier NOT NULL PRIMARY KEY,
    BillNumber nvarchar(50) NULL,
    VendorID nvarchar(50) NULL,
    BillDate datetime NULL,
    BillDueDate datetime NULL,
    HasLinkedFiles smallint NULL
);

CREATE TABLE MessageTable (
    MessageID uniqueidentifier NOT NULL PRIMARY KEY,
    MessageDate datetime NULL,
    MessageFrom nvarchar(50) NULL,
    MessageTo nvarchar(50) NULL,
    MessageAction int NULL,
    MessageReaded smallint NULL,
    Message ntext NULL,
    DeleteStatus int NULL,
    HasLinkedFiles smallint NULL,
    LastUpdated datetime NULL
);

CREATE TABLE LinkedFiles (
    LinkedFileID uniqueidentifier NOT NULL PRIMARY KEY,
    LinkedRecordID nvarchar(50) NULL,
    EntryType int NULL,
    FileURL nvarchar(500) NULL,
    Description nvarchar(255) NULL,
    EmployeeID nvarchar(50) NULL,
    LastUpdated datetime NULL
);

CREATE TABLE Client (
    ClientID nvarchar(50) NOT NULL PRIMARY KEY,
    HasLinkedFiles smallint NULL
);

CREATE TABLE ClientContact (
    CliConID nvarchar(50) NOT NULL PRIMARY KEY,
    HasLinkedFiles smallint NULL
);

CREATE TABLE Budget (
    BudgetID nvarchar(50) NOT NULL PRIMARY KEY,
    HasLinkedFiles smallint NULL
);

CREATE TABLE FeeSchedule (
    FSID nvarchar(50) NOT NULL PRIMARY KEY,
    HasLinkedFiles smallint NULL
);

CREATE TABLE FeeScheduleExp (
    FSExpID nvarchar(50) NOT NULL PRIMARY KEY,
    HasLinkedFiles smallint NULL
);

CREATE TABLE ProjectJournal (
    JournalID uniqueidentifier NOT NULL PRIMARY KEY,
    HasLinkedFiles smallint NULL
);

CREATE TABLE PTORequests (
    PTOID uniqueidentifier NOT NULL PRIMARY KEY,
    HasLinkedFiles smallint NULL
);

CREATE TABLE Settings (
    SettingName nvarchar(100) NULL,
    SettingValue ntext NULL,
    UserKey nvarchar(100) NULL
);

CREATE TABLE SecuritySettings (
    EmployeeID nvarchar(50) NULL,
    SecurityType int NULL,
    SecuritySetting nvarchar(255) NULL
);

CREATE TABLE UserLog (
    UserID nvarchar(50) NULL,
    Action nvarchar(20) NULL,
    LogDate datetime NULL,
    IPAddress nvarchar(50) NULL
);

CREATE TABLE WorkFlow (
    WorkFlowID uniqueidentifier NOT NULL PRIMARY KEY,
    RecordID nvarchar(50) NULL,
    SrvcType int NULL,
    ApprovalStatus int NULL
);
