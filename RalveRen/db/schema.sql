-- Database schema of the RADIUS billing system (T-SQL): tables, the AssignService procedure and the rows a new installation needs.

CREATE TABLE Operators (
    ID int IDENTITY(1,1) PRIMARY KEY,
    UserID nvarchar(50) NOT NULL,
    Password nvarchar(50),
    Name nvarchar(50),
    CompanyID int NOT NULL DEFAULT (0),
    Administrator bit NOT NULL DEFAULT (0),
    Disable bit NOT NULL DEFAULT (0)
)
GO

CREATE TABLE Companies (
    ID int IDENTITY(1,1) PRIMARY KEY,
    Name nvarchar(50)
)
GO

-- One row per address of a company's pool.
CREATE TABLE IPPools (
    ID int IDENTITY(1,1) PRIMARY KEY,
    CompanyID int NOT NULL DEFAULT (0),
    IP nvarchar(15)
)
GO

-- The NAS clients; IncomingPort is the port for disconnect messages (0: none).
CREATE TABLE Clients (
    ID int IDENTITY(1,1) PRIMARY KEY,
    IP nvarchar(15),
    Secret nvarchar(50),
    Name nvarchar(50),
    IncomingPort int NOT NULL DEFAULT (0)
)
GO

CREATE TABLE Customers (
    ID int IDENTITY(1,1) PRIMARY KEY,
    FName nvarchar(30),
    MName nvarchar(30),
    LName nvarchar(30),
    Address1 nvarchar(50),
    Address2 nvarchar(50),
    City nvarchar(50),
    State nvarchar(50),
    ZIP nvarchar(50),
    Phone nvarchar(50),
    Fax nvarchar(50),
    Email nvarchar(50),
    IdentificationNumber nvarchar(50),
    BirthDate datetime,
    MaxConn int NOT NULL DEFAULT (0),
    Disable bit NOT NULL DEFAULT (0),
    Deleted bit NOT NULL DEFAULT (0),
    StartDate datetime,
    EndDate datetime,
    CompanyID int NOT NULL DEFAULT (0),
    ServiceID int NOT NULL DEFAULT (0),
    Balance money NOT NULL DEFAULT (0),
    Email_Sent bit NOT NULL DEFAULT (0),
    Use_IP_Pool bit NOT NULL DEFAULT (0),
    FirstLoginDate datetime
)
GO

-- IP: a fixed address for the login (Framed-IP-Address); NULL: none.
CREATE TABLE Logins (
    ID int IDENTITY(1,1) PRIMARY KEY,
    CustomerID int NOT NULL DEFAULT (0),
    LoginID nvarchar(50) NOT NULL,
    Password nvarchar(50),
    IP nvarchar(15)
)
GO

CREATE TABLE Services (
    ID int IDENTITY(1,1) PRIMARY KEY,
    CompanyID int NOT NULL DEFAULT (0),
    Name nvarchar(50),
    SignupFee money NOT NULL DEFAULT (0),
    MonthlyFee money NOT NULL DEFAULT (0),
    Duration int NOT NULL DEFAULT (0),
    DurationType char(1),
    Activate_On_First_Login bit NOT NULL DEFAULT (0),
    BillingDay smallint NOT NULL DEFAULT (0),
    MaxConn int NOT NULL DEFAULT (0),
    MaxLogin int NOT NULL DEFAULT (0),
    Disable bit NOT NULL DEFAULT (0),
    BillingModel smallint NOT NULL DEFAULT (0),
    EAPType smallint NOT NULL DEFAULT (0),
    StartTime nvarchar(8),
    EndTime nvarchar(8),
    MinuteFee money NOT NULL DEFAULT (0),
    MinTime int NOT NULL DEFAULT (0),
    KByteFee money NOT NULL DEFAULT (0),
    MinuteFee2 money NOT NULL DEFAULT (0),
    MinTime2 int NOT NULL DEFAULT (0),
    EnableSurcharges bit NOT NULL DEFAULT (0),
    FirstCallFee money NOT NULL DEFAULT (0),
    ConnectionFee money NOT NULL DEFAULT (0),
    MaintenanceFee money NOT NULL DEFAULT (0),
    MaintenanceDays int NOT NULL DEFAULT (0),
    IsVoIP bit NOT NULL DEFAULT (0)
)
GO

-- Attributes of a service (CustomerID 0) or of a customer (ServiceID 0); PeriodID NULL: all periods.
CREATE TABLE CustomAttribs (
    ID int IDENTITY(1,1) PRIMARY KEY,
    ServiceID int NOT NULL DEFAULT (0),
    CustomerID int NOT NULL DEFAULT (0),
    PeriodID int,
    AttribName nvarchar(100),
    AttribValue nvarchar(255),
    EvaluateAttribName nvarchar(100) DEFAULT (''),
    EvaluateType int NOT NULL DEFAULT (0),
    EvaluateValue nvarchar(255) DEFAULT (''),
    OrderId int
)
GO

CREATE TABLE Surcharges (
    ID int IDENTITY(1,1) PRIMARY KEY,
    ServiceID int NOT NULL DEFAULT (0),
    Surcharge money NOT NULL DEFAULT (0),
    SurchargeType int NOT NULL DEFAULT (0),
    EvaluateAttribName nvarchar(100) DEFAULT (''),
    EvaluateType int NOT NULL DEFAULT (0),
    EvaluateValue nvarchar(255) DEFAULT (''),
    OrderId int NOT NULL DEFAULT (0)
)
GO

CREATE TABLE VoIPPrices (
    ID int IDENTITY(1,1) PRIMARY KEY,
    ServiceID int NOT NULL DEFAULT (0),
    CountryCode nvarchar(20),
    Price money NOT NULL DEFAULT (0)
)
GO

CREATE TABLE Payments (
    CustomerID int NOT NULL,
    ServiceID int NOT NULL,
    PayDate datetime NOT NULL DEFAULT (getdate()),
    Signup money NOT NULL DEFAULT (0),
    Monthly money NOT NULL DEFAULT (0),
    Usage money NOT NULL DEFAULT (0),
    Total money NOT NULL DEFAULT (0),
    PayMethod int NOT NULL DEFAULT (0),
    OperatorID nvarchar(50)
)
GO

-- One row per finished session; Minutes and Minutes2 are the billed units of the two periods.
CREATE TABLE Usage (
    ID int IDENTITY(1,1) PRIMARY KEY,
    CustomerID int NOT NULL DEFAULT (0),
    LoginID nvarchar(50),
    NasIP nvarchar(15),
    NasPort nvarchar(20),
    IP nvarchar(15),
    AcctSessionId nvarchar(50),
    CallingStationID nvarchar(50),
    DialedNumber nvarchar(50),
    StartTime datetime,
    StopTime datetime NOT NULL DEFAULT (getdate()),
    Minutes int NOT NULL DEFAULT (0),
    Minutes2 int NOT NULL DEFAULT (0),
    Download bigint NOT NULL DEFAULT (0),
    Upload bigint NOT NULL DEFAULT (0),
    TerminationCause int NOT NULL DEFAULT (0),
    Cost money NOT NULL DEFAULT (0)
)
GO

-- Open sessions; LastUpdate, TotalTime and the octets come from the last accounting packet.
CREATE TABLE Connected (
    LoginID nvarchar(50) NOT NULL,
    CustomerID int NOT NULL DEFAULT (0),
    IP nvarchar(15),
    NasIP nvarchar(15),
    NasPort nvarchar(20),
    AcctSessionId nvarchar(50),
    StartTime datetime NOT NULL DEFAULT (getdate()),
    LastUpdate datetime NOT NULL DEFAULT (getdate()),
    TotalTime int NOT NULL DEFAULT (0),
    InOctets bigint NOT NULL DEFAULT (0),
    OutOctets bigint NOT NULL DEFAULT (0)
)
GO

-- The packet log page groups by the nullable columns and sums the int ones.
CREATE TABLE PacketLog (
    [Date] datetime NOT NULL DEFAULT (getdate()),
    PacketType nvarchar(30),
    ClientIP nvarchar(15),
    UserName nvarchar(50),
    TargetIP nvarchar(15),
    Length int NOT NULL DEFAULT (0),
    Attributes nvarchar(4000) NOT NULL DEFAULT ('')
)
GO

CREATE TABLE ErrorLog (
    ID int IDENTITY(1,1) PRIMARY KEY,
    [Date] datetime NOT NULL DEFAULT (getdate()),
    ErrorID bigint NOT NULL DEFAULT (0),
    Message nvarchar(4000)
)
GO

CREATE TABLE Settings (
    ServerIP nvarchar(15),
    Auth_Port int NOT NULL DEFAULT (1812),
    Acc_Port int NOT NULL DEFAULT (1813),
    Machine_Name nvarchar(50),
    SMTP_Server nvarchar(50) DEFAULT (''),
    Enable_Proxy bit NOT NULL DEFAULT (0),
    Packet_Log bit NOT NULL DEFAULT (0),
    Enable_Disconnect_Message bit NOT NULL DEFAULT (0),
    Enable_VoIP bit NOT NULL DEFAULT (0),
    VoIP_Check_Password bit NOT NULL DEFAULT (0),
    VoIP_Disconnect_Causes_Charged nvarchar(100) DEFAULT (''),
    VoIP_Call_Origin nvarchar(20),
    VoIP_Call_Type nvarchar(20),
    Security_Required bit NOT NULL DEFAULT (0),
    By_Seconds bit NOT NULL DEFAULT (0),
    Load_Custom_Attributes bit NOT NULL DEFAULT (0),
    Log_Mode int NOT NULL DEFAULT (0),
    Log_Errors_In_DB bit NOT NULL DEFAULT (0),
    Allow_PAP bit NOT NULL DEFAULT (0),
    Allow_CHAP bit NOT NULL DEFAULT (0),
    Allow_MSCHAP bit NOT NULL DEFAULT (0),
    Allow_MSCHAP2 bit NOT NULL DEFAULT (0),
    Allow_EAP_MD5 bit NOT NULL DEFAULT (0),
    Allow_EAP_TLS bit NOT NULL DEFAULT (0),
    Allow_EAP_MSCHAP_V2 bit NOT NULL DEFAULT (0),
    Enable_MPPE bit NOT NULL DEFAULT (0),
    MPPE_Policy int NOT NULL DEFAULT (0),
    MPPE_40 bit NOT NULL DEFAULT (0),
    MPPE_128 bit NOT NULL DEFAULT (0),
    Enable_Notifications bit NOT NULL DEFAULT (0),
    Notif_Start_Time nvarchar(8),
    Notif_Days_Befor int NOT NULL DEFAULT (0),
    Notif_Credit_Lessthan money NOT NULL DEFAULT (0),
    Acct_Interim_Interval int NOT NULL DEFAULT (0)
)
GO

-- Gives the customer the service and its end date, adds the usage credit to the balance and records the payment.
CREATE PROCEDURE AssignService @Customer_ID int, @Service_ID int, @Operator_ID varchar(30), @PayType int, @Signup money, @Monthly money, @Usage money, @EndDate datetime, @CurrentDate datetime
AS
BEGIN
    UPDATE Customers SET ServiceID = @Service_ID, EndDate = @EndDate, Balance = Balance + @Usage WHERE ID = @Customer_ID;
    INSERT INTO Payments (CustomerID, ServiceID, PayDate, Signup, Monthly, Usage, Total, PayMethod, OperatorID)
    VALUES (@Customer_ID, @Service_ID, @CurrentDate, @Signup, @Monthly, @Usage, @Signup + @Monthly + @Usage, @PayType, @Operator_ID);
END
GO

INSERT INTO Settings (ServerIP, Auth_Port, Acc_Port, Machine_Name, SMTP_Server, Enable_Proxy, Packet_Log,
    Enable_Disconnect_Message, Enable_VoIP, VoIP_Check_Password, VoIP_Disconnect_Causes_Charged, VoIP_Call_Origin,
    VoIP_Call_Type, Security_Required, By_Seconds, Load_Custom_Attributes, Log_Mode, Log_Errors_In_DB, Allow_PAP,
    Allow_CHAP, Allow_MSCHAP, Allow_MSCHAP2, Allow_EAP_MD5, Allow_EAP_TLS, Allow_EAP_MSCHAP_V2, Enable_MPPE,
    MPPE_Policy, MPPE_40, MPPE_128, Enable_Notifications, Notif_Start_Time, Notif_Days_Befor, Notif_Credit_Lessthan,
    Acct_Interim_Interval)
VALUES ('127.0.0.1', 1812, 1813, 'localhost', '', 0, 0,
    0, 0, 1, '', 'answer',
    'VoIP', 0, 1, 1, 1, 1, 1,
    1, 1, 1, 1, 0, 1, 0,
    1, 0, 1, 0, '00:00', 7, 5,
    300)
GO

INSERT INTO Operators (UserID, Password, Name, CompanyID, Administrator, Disable) VALUES ('admin', 'admin', 'Administrator', 0, 1, 0)
GO
