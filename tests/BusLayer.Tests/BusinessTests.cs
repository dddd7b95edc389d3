/*
 * Drives Business end to end against a live database: each test seeds Services, Customers, Logins
 * and related tables with parameterised SQL, builds a RADIUS packet, calls one Business entry
 * point, then reads reply attributes or tables back. Access tests sign the password as CHAP over
 * the packet's authenticator. Accounting tests send Start and Stop packets that share an
 * Acct-Session-Id, and maintenance tests insert back-dated Connected rows before calling
 * ScheduledMaintenance. Every test uses the process-wide Settings.Instance, which the constructor
 * replaces each time, so tests must not run in parallel. Rows are never deleted between tests, so
 * assertions filter by the IDs each test creates, except where a test first clears Connected.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using BusLayer;
using Evolynx.RADIUS.Common;
using Evolynx.RADIUS.Common.Enums;
using RadiusDb;
using TestHarness;
using Xunit;

// Settings.Instance is one for the process.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class BusinessTests
{
    // Names that Business.cs passes hidden; the stand-in keeps them as written there.
    const string TimeLimitName = "UwBlAHMAcwBpAG8AbgAtAFQAaQBtAGUAbwB1AHQA"; // set from CalculateSessionTimeout in Authenticate
    const string StatusTypeName = "QQBjAGMAdAAtAFMAdABhAHQAdQBzAC0AVAB5AHAAZQA="; // what AccountingOther switches on

    /// <summary>
    /// The first read of Db.ConnectionString starts the database process and registers the
    /// connection string, so every query below depends on this field.
    /// </summary>
    static readonly string cs = Db.ConnectionString;
    /// <summary>
    /// xUnit builds a new class instance per test, so each test gets its own Business.
    /// </summary>
    readonly Business business = new Business();

    public BusinessTests()
    {
        // Replacing Settings before every test discards flags and client lists that earlier tests
        // set on the shared instance.
        Settings.Instance = new Settings();
    }

    [Fact]
    public void AcceptedLoginGetsItsTimeLimitAPoolAddressAndTheAttributesThatApply()
    {
        // Without this the gate stays closed and every login is refused, as
        // NothingIsAcceptedWhileTheGateIsClosed shows.
        Settings.Instance.BusLayerCode = 1;
        Settings.Instance.Radius.EnableCustomAttributes = true;
        int service = Service(fee: 6, fee2: 6);
        // Balance 3 at 6.00 a minute buys half a minute; pool: true makes the address come from
        // company 901's IPPools rows.
        int customer = Customer(service, balance: 3, pool: true, company: 901);
        Sql("INSERT INTO IPPools (CompanyID, IP) VALUES (901, '10.9.0.1'); INSERT INTO IPPools (CompanyID, IP) VALUES (901, '10.9.0.2')");
        Sql("INSERT INTO Connected (LoginID, CustomerID, IP) VALUES ('other', 0, '10.9.0.1')");
        // A customer attribute whose condition is NAS-Port = 7; the packet below sends NAS-Port 7,
        // so Filter-Id must come back.
        Attrib(0, customer, null, "Filter-Id", "gold", "NAS-Port", "7");
        // This service attribute's condition is NAS-Port = 8, which the packet does not match, so
        // Idle-Timeout is expected to be absent.
        Attrib(service, 0, null, "Idle-Timeout", "600", "NAS-Port", "8");
        // Two attributes with no condition name, tied to periods 1 and 2; with the default all-day
        // window the test expects period 1 to apply and period 2 not to.
        Attrib(service, 0, 1, "Port-Limit", "2", "", "");
        Attrib(service, 0, 2, "Callback-Id", "night", "", "");

        var packet = Packet(PacketType.AccessRequest, Login(customer), "NAS-Port", "7");
        Assert.Equal(1, Authenticate(packet, "pw"));
        // 0.5 minute is returned as "30", so the time limit is in seconds.
        Assert.Equal("30", Reply(packet, TimeLimitName)); // 3.00 at 6.00 a minute
        Assert.Equal("10.9.0.2", Reply(packet, "Framed-IP-Address"));
        Assert.Equal("gold", Reply(packet, "Filter-Id"));
        Assert.Equal("2", Reply(packet, "Port-Limit"));
        Assert.Null(Reply(packet, "Idle-Timeout"));
        Assert.Null(Reply(packet, "Callback-Id"));
    }

    [Fact]
    public void NothingIsAcceptedWhileTheGateIsClosed()
    {
        // BusLayerCode keeps the value a fresh Settings gives it, which refuses even a valid login
        // with the right password.
        Assert.Equal(0, Auth(Login(Customer(Service()))));
    }

    [Fact]
    public void UnknownLoginIsRefused()
    {
        Settings.Instance.BusLayerCode = 1;
        Assert.Equal(0, Auth("nobody"));
    }

    [Fact]
    public void WrongPasswordIsRefused()
    {
        Settings.Instance.BusLayerCode = 1;
        Assert.Equal(0, Auth(Login(Customer(Service())), "wrong"));
    }

    [Fact]
    public void DisabledCustomerIsRefused()
    {
        Settings.Instance.BusLayerCode = 1;
        Assert.Equal(0, Auth(Login(Customer(Service(), disable: true))));
    }

    [Fact]
    public void ExpiredCustomerIsRefused()
    {
        Settings.Instance.BusLayerCode = 1;
        Assert.Equal(0, Auth(Login(Customer(Service(), endDays: -1))));
    }

    [Fact]
    public void DisabledServiceIsRefused()
    {
        Settings.Instance.BusLayerCode = 1;
        Assert.Equal(0, Auth(Login(Customer(Service(disable: true)))));
    }

    [Fact]
    public void LoginOverItsConnectionLimitIsRefused()
    {
        Settings.Instance.BusLayerCode = 1;
        int customer = Customer(Service());
        // Customer sets MaxConn to 1, so one Connected row for the login already fills the limit.
        Sql("INSERT INTO Connected (LoginID, CustomerID) VALUES (@p0, @p1)", Login(customer), customer);
        Assert.Equal(0, Auth(Login(customer)));
    }

    [Fact]
    public void BalanceUnderTheMinimumChargeIsRefused()
    {
        Settings.Instance.BusLayerCode = 1;
        // MinTime 5 at 1.00 a minute needs 5.00 of balance; 4 is not enough.
        Assert.Equal(0, Auth(Login(Customer(Service(fee: 1, fee2: 1, minTime: 5), balance: 4))));
    }

    [Fact]
    public void ClientsAreLoaded()
    {
        Sql("INSERT INTO Clients (IP, Secret, Name, IncomingPort) VALUES ('127.0.0.9', 'tops', 'nas9', 3799)");
        ClientInfo client = business.LoadClients().GetClient("127.0.0.9");
        Assert.Equal("tops", client.Secret);
        Assert.Equal(3799, client.IncomingPort);
    }

    [Fact]
    public void AuthenticationPacketIsLoggedWithoutItsPassword()
    {
        Settings.Instance.BusLayerCode = 1;
        // Only authentication packets are logged under this flag; the row is then found by the
        // login it carries.
        Settings.Instance.Radius.PacketLog = PacketLogFlags.Authentication;
        string login = Login(Customer(Service()));
        Auth(login, "pw", "NAS-Port", "5");
        DataRow row = Table("SELECT * FROM PacketLog WHERE UserName = @p0", login).Rows[0];
        Assert.Equal("AccessRequest", row["PacketType"]);
        Assert.Equal("127.0.0.1", row["ClientIP"]);
        Assert.Contains("NAS-Port=5", (string)row["Attributes"]);
        // The CHAP-Password attribute Authenticate adds must be left out of the logged attribute
        // text.
        Assert.DoesNotContain("CHAP-Password", (string)row["Attributes"]);
    }

    [Fact]
    public void ErrorIsWrittenAndTheLogTruncated()
    {
        // WriteError returns the new row's ID, which the next line uses to read the message back.
        long id = business.WriteError("disk full", 42);
        Assert.Equal("disk full", Sql("SELECT Message FROM ErrorLog WHERE ID = @p0", id));
        business.TruncateErrorLog();
        Assert.Equal(0, Sql("SELECT COUNT(*) FROM ErrorLog"));
    }

    [Fact]
    public void StartPutsTheSessionOnlineAndStartsTheServiceOnFirstLogin()
    {
        Settings.Instance.BusLayerCode = 1;
        // endDays: -5 would refuse the login, but with activation on first login and a 30-day
        // duration ('D' from Service) the first Start must move EndDate to about now plus 30 days.
        int customer = Customer(Service(activate: true, duration: 30), endDays: -5);
        Start(Login(customer), "s1");
        // the query of the online users report
        DataTable online = Table(" Select Co.*, Cu.FName, Cu.LName From Connected AS Co WITH (NOLOCK) JOIN Customers AS Cu WITH (NOLOCK) ON Cu.ID = Co.CustomerID");
        // Single fails if the login has no row or more than one, so it also checks that Start
        // inserted the session once.
        DataRow row = online.Rows.Cast<DataRow>().Single(r => (string)r["LoginID"] == Login(customer));
        Assert.Equal("10.8.0.1", row["IP"]);
        Assert.Equal("127.0.0.1", row["NasIP"]);
        DataRow c = Table("SELECT FirstLoginDate, EndDate FROM Customers WHERE ID = @p0", customer).Rows[0];
        Assert.NotEqual(DBNull.Value, c["FirstLoginDate"]);
        // The one-minute lower bound allows for the time between Start and this read.
        Assert.InRange((DateTime)c["EndDate"], DateTime.Now.AddDays(30).AddMinutes(-1), DateTime.Now.AddDays(30));
    }

    [Fact]
    public void StopOfAPerMinuteServiceWritesUsageAndDeductsWholeMinutes()
    {
        Settings.Instance.BusLayerCode = 1;
        int customer = Customer(Service(fee: 0.5m, fee2: 0.5m), balance: 10);
        Start(Login(customer), "s2");
        // 150 seconds is 2.5 minutes, billed as 3 whole minutes: 3 x 0.50 = 1.50, and 10 - 1.50
        // leaves 8.50.
        Stop(Login(customer), "s2", "150", "0", "0");
        Assert.Equal(0, Sql("SELECT COUNT(*) FROM Connected WHERE LoginID = @p0", Login(customer)));
        DataRow usage = Table("SELECT * FROM [Usage] WHERE CustomerID = @p0", customer).Rows[0];
        Assert.Equal(3, usage["Minutes"]);
        Assert.Equal(1.5m, usage["Cost"]);
        Assert.Equal(8.5m, Sql("SELECT Balance FROM Customers WHERE ID = @p0", customer));
    }

    [Fact]
    public void StopAcrossTwoPeriodsBillsEachPeriodKilobytesAndSurcharges()
    {
        Settings.Instance.BusLayerCode = 1;
        // MinuteFee 0.01 applies from 08:00:00 to 19:59:59 and MinuteFee2 0.02 outside it;
        // surcharges are off unless this flag is set.
        int service = Service(fee: 0.01m, fee2: 0.02m, start: "08:00:00", end: "19:59:59", kbyteFee: 0.001m, surcharges: true);
        // SurchargeType 0 adds 0.01 to each minute's fee and SurchargeType 1 adds 1.00 once per
        // connection, as the expected balance below works out.
        Sql("INSERT INTO Surcharges (ServiceID, Surcharge, SurchargeType) VALUES (@p0, 0.01, 0); INSERT INTO Surcharges (ServiceID, Surcharge, SurchargeType) VALUES (@p0, 1, 1)", service);
        int customer = Customer(service, balance: 100);
        Start(Login(customer), "s3");
        // 86400 seconds is 1440 minutes, 720 inside the window and 720 outside; 102400 + 409600
        // octets are 500 KB at 1024 bytes each.
        Stop(Login(customer), "s3", "86400", "102400", "409600");
        DataRow usage = Table("SELECT * FROM [Usage] WHERE CustomerID = @p0", customer).Rows[0];
        Assert.Equal(720, usage["Minutes"]);
        Assert.Equal(720, usage["Minutes2"]);
        Assert.Equal(102400L, usage["Upload"]);
        Assert.Equal(409600L, usage["Download"]);
        // 720 x 0.02 + 720 x 0.03 (both with the per-minute surcharge) + 500 KB x 0.001 + 1 per connection
        Assert.Equal(62.5m, Sql("SELECT Balance FROM Customers WHERE ID = @p0", customer));
    }

    [Fact]
    public void InterimUpdatesTheSession()
    {
        Settings.Instance.BusLayerCode = 1;
        string login = Login(Customer(Service()));
        Start(login, "s4");
        // The status attribute is set as a raw four-byte big-endian value 3, which the test name
        // treats as an interim update; Business then finds the Connected row by login and session.
        business.AccountingOther(Packet(PacketType.AccountingRequest, login, StatusTypeName, new byte[] { 0, 0, 0, 3 }, "Acct-Session-Id", "s4",
            "Acct-Session-Time", "60", "Acct-Input-Octets", "1000", "Acct-Output-Octets", "2000"));
        DataRow row = Table("SELECT * FROM Connected WHERE LoginID = @p0", login).Rows[0];
        Assert.Equal(60, row["TotalTime"]);
        Assert.Equal(1000L, row["InOctets"]);
        Assert.Equal(2000L, row["OutOctets"]);
    }

    [Fact]
    public void MaintenanceEndsAStaleSessionAndDisconnectsAnExpiredOne()
    {
        // With a 60-second interim interval, a session whose LastUpdate is an hour old counts as
        // stale.
        Settings.Instance.Radius.Acct_Interim_Interval = 60;
        Settings.Instance.Radius.Enable_Disconnect_Message = true;
        using (UdpClient nas = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
        {
            // Ten seconds lets a missing Disconnect-Request fail the test instead of blocking
            // forever.
            nas.Client.ReceiveTimeout = 10000;
            // Clearing Connected keeps rows left by other tests out of maintenance and out of the
            // final count.
            Sql("DELETE FROM Connected; DELETE FROM Clients WHERE IP = '127.0.0.1'");
            Sql("INSERT INTO Clients (IP, Secret, Name, IncomingPort) VALUES ('127.0.0.1', 'secret', 'nas', @p0)", ((IPEndPoint)nas.Client.LocalEndPoint).Port);
            // Settings holds its own client list, so it must be reloaded after the Clients row
            // changes.
            Settings.Instance.Clients = business.LoadClients();
            int stale = Customer(Service(fee: 0.5m, fee2: 0.5m), balance: 10);
            // TotalTime 120 seconds is 2 minutes at 0.50, so ending this stale session bills 1.00
            // and leaves a balance of 9.
            Sql("INSERT INTO Connected (LoginID, CustomerID, NasIP, AcctSessionId, StartTime, LastUpdate, TotalTime) VALUES (@p0, @p1, '127.0.0.1', 'old', @p2, @p2, 120)",
                Login(stale), stale, DateTime.Now.AddHours(-1));
            // Customer 999999 is not seeded, and the final count expects this stale row removed
            // anyway.
            Sql("INSERT INTO Connected (LoginID, CustomerID, AcctSessionId, StartTime, LastUpdate) VALUES ('gone', 999999, 'gone', @p0, @p0)", DateTime.Now.AddHours(-1));
            int expired = Customer(Service(), endDays: -1);
            Sql("INSERT INTO Connected (LoginID, CustomerID, NasIP, AcctSessionId) VALUES (@p0, @p1, '127.0.0.1', 'live')", Login(expired), expired);
            int overdrawn = Customer(Service(), balance: -1);
            Sql("INSERT INTO Connected (LoginID, CustomerID, NasIP, AcctSessionId) VALUES (@p0, @p1, '127.0.0.1', 'low')", Login(overdrawn), overdrawn);

            business.ScheduledMaintenance(null);

            IPEndPoint from = new IPEndPoint(IPAddress.Any, 0);
            // The expired session's request is expected first and the overdrawn one second; the
            // test depends on that order.
            byte[] sent = nas.Receive(ref from);
            Assert.Equal(40, sent[0]); // Disconnect-Request
            Assert.Equal(Login(expired), UserName(sent));
            Assert.Equal(Login(overdrawn), UserName(nas.Receive(ref from))); // a balance below zero buys no time
            Assert.Equal(0, Sql("SELECT COUNT(*) FROM Connected"));
            Assert.Equal(2, Sql("SELECT Minutes FROM [Usage] WHERE CustomerID = @p0", stale));
            Assert.Equal(9m, Sql("SELECT Balance FROM Customers WHERE ID = @p0", stale));
        }
    }

    [Fact]
    public void MaintenanceBillsAStaleSessionBySecondsWhenSet()
    {
        Settings.Instance.Radius.Acct_Interim_Interval = 60;
        // Per-second billing: TotalTime 90 at 0.60 a minute costs 90 x 0.01 = 0.90, so 10 leaves
        // 9.10 and Minutes holds the 90 seconds.
        Settings.Instance.Radius.BySeconds = true;
        int stale = Customer(Service(fee: 0.6m, fee2: 0.6m), balance: 10);
        Sql("INSERT INTO Connected (LoginID, CustomerID, AcctSessionId, StartTime, LastUpdate, TotalTime) VALUES (@p0, @p1, 'old', @p2, @p2, 90)",
            Login(stale), stale, DateTime.Now.AddHours(-1));
        business.ScheduledMaintenance(null);
        Assert.Equal(90, Sql("SELECT Minutes FROM [Usage] WHERE CustomerID = @p0", stale));
        Assert.Equal(9.1m, Sql("SELECT Balance FROM Customers WHERE ID = @p0", stale));
    }

    [Fact]
    public void FreePeriodOfADebitServiceGetsNoZeroTimeLimitAndMaintenanceKeepsItsSessions()
    {
        Settings.Instance.BusLayerCode = 1;
        Settings.Instance.Radius.Enable_Disconnect_Message = true;
        // Maintenance walks every Connected row, so rows from earlier tests are cleared before
        // counting.
        Sql("DELETE FROM Connected; DELETE FROM Clients WHERE IP = '127.0.0.1'");
        Sql("INSERT INTO Clients (IP, Secret, Name, IncomingPort) VALUES ('127.0.0.1', 'secret', 'nas', 3799)");
        Settings.Instance.Clients = business.LoadClients();
        // Fee 0 all day with the default all-day window, so no charged period ever starts.
        int allDay = Customer(Service(fee: 0, fee2: 6), balance: 3);
        var packet = Packet(PacketType.AccessRequest, Login(allDay));
        Assert.Equal(1, Authenticate(packet, "pw"));
        Assert.Equal(int.MaxValue.ToString(), Reply(packet, TimeLimitName)); // no period with a fee ever comes
        // free from 11:00 to 13:00, then 1.00 a minute: from noon, 3000 lasts more than two days
        int noon = Customer(Service(fee: 0, fee2: 1, start: "11:00:00", end: "13:00:00"), balance: 3000);
        // The most recent noon that has passed: today at 12:00 if that is past, otherwise
        // yesterday at 12:00.
        DateTime started = DateTime.Today.AddHours(12) > DateTime.Now ? DateTime.Today.AddHours(-12) : DateTime.Today.AddHours(12);
        Sql("INSERT INTO Connected (LoginID, CustomerID, NasIP, AcctSessionId, StartTime) VALUES (@p0, @p1, '127.0.0.1', 'free', @p2)",
            Login(allDay), allDay, DateTime.Now.AddMinutes(-1));
        Sql("INSERT INTO Connected (LoginID, CustomerID, NasIP, AcctSessionId, StartTime) VALUES (@p0, @p1, '127.0.0.1', 'noon', @p2)",
            Login(noon), noon, started);
        business.ScheduledMaintenance(null);
        // Neither session may be disconnected or ended, so both rows remain.
        Assert.Equal(2, Sql("SELECT COUNT(*) FROM Connected"));
    }

    [Fact]
    public void MalformedTemplateSendsNothingAndMarksNoAddress()
    {
        Settings.Instance.Notifications.Credit_Lessthan = 5;
        Customer(Service(), balance: 1, email: "template@example.org");
        // The template sits in the test's base directory under the name NotifyByEmail loads; it is
        // deleted in finally even if the call throws.
        string template = AppDomain.CurrentDomain.BaseDirectory + "Tm9SZXNwb25zZS1DcmVkaXQubWFpbC54bWw="; // the name as written in Business.NotifyByEmail
        // The XML is not well formed, so no mail can be built from it.
        File.WriteAllText(template, "<mail><from>");
        try
        {
            business.NotifyByEmail(null);
        }
        finally
        {
            File.Delete(template);
        }
        // The address is still listed for the balance rule, so NotifyByEmail did not mark it as
        // sent.
        Assert.Contains("template@example.org", new RadiusRepository().GetNotificationEmails(1));
    }

    [Fact]
    public void NotificationAddressesAreChosenByBalanceAndByEndDateAndMarkedAsSent()
    {
        // NotifyByEmail stops at its templates, which it loads by hidden names: the choice is the repository's.
        Settings.Instance.Notifications.Credit_Lessthan = 5;
        // Balance below 5 selects for rule 1; an end date within 7 days selects for rule 2.
        Settings.Instance.Notifications.Days_Befor = 7;
        Customer(Service(), balance: 1, email: "low@example.org");
        Customer(Service(), balance: 50, endDays: 3, email: "ending@example.org");
        // BillingModel 0 keeps this low-balance customer out of the balance list.
        Customer(Service(billing: 0), balance: 1, email: "credit@example.org");
        // Email_Sent already set keeps this customer out of both lists.
        Customer(Service(), balance: 1, endDays: 3, email: "sent@example.org", emailSent: true);
        RadiusRepository repository = new RadiusRepository();
        var byBalance = repository.GetNotificationEmails(1);
        var byEndDate = repository.GetNotificationEmails(2);
        Assert.Contains("low@example.org", byBalance);
        Assert.DoesNotContain("ending@example.org", byBalance);
        Assert.DoesNotContain("credit@example.org", byBalance);
        Assert.DoesNotContain("sent@example.org", byBalance);
        Assert.Contains("ending@example.org", byEndDate);
        Assert.DoesNotContain("low@example.org", byEndDate);
        Assert.DoesNotContain("sent@example.org", byEndDate);
        // An address as Business hands it over marks that customer alone.
        repository.MarkEmailsSent(new List<string> { CommonHelpers.DecodeBase64("JwA=") + "low@example.org" + CommonHelpers.DecodeBase64("JwA=") });
        Assert.DoesNotContain("low@example.org", repository.GetNotificationEmails(1));
        Assert.Contains("ending@example.org", repository.GetNotificationEmails(2));
    }

    static int Service(int billing = 1, decimal fee = 6, decimal fee2 = 6, string start = "00:00:00", string end = "23:59:59", int minTime = 0,
        decimal kbyteFee = 0, bool disable = false, bool surcharges = false, bool activate = false, int duration = 0)
    {
        // SCOPE_IDENTITY returns a decimal, hence Convert.ToInt32; billing goes as short and every
        // service has DurationType 'D'.
        return Convert.ToInt32(Sql(@"INSERT INTO Services (Name, BillingModel, MinuteFee, MinuteFee2, StartTime, EndTime, MinTime, KByteFee, Disable,
                EnableSurcharges, Activate_On_First_Login, Duration, DurationType) VALUES ('test', @p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, 'D');
            SELECT SCOPE_IDENTITY()", (short)billing, fee, fee2, start, end, minTime, kbyteFee, disable, surcharges, activate, duration));
    }

    // The customer's login is Login(ID), its password "pw".
    static int Customer(int service, decimal balance = 10, bool disable = false, int endDays = 30, bool pool = false, int company = 0,
        string email = "", bool emailSent = false)
    {
        // MaxConn is fixed at 1 and EndDate is endDays from now, so a negative endDays makes the
        // customer already expired.
        int id = Convert.ToInt32(Sql(@"INSERT INTO Customers (FName, LName, MaxConn, Disable, EndDate, CompanyID, ServiceID, Balance, Email, Email_Sent, Use_IP_Pool)
            VALUES ('Test', 'Customer', 1, @p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7); SELECT SCOPE_IDENTITY()",
            disable, DateTime.Now.AddDays(endDays), company, service, balance, email, emailSent, pool));
        Sql("INSERT INTO Logins (CustomerID, LoginID, Password) VALUES (@p0, @p1, 'pw')", id, Login(id));
        return id;
    }

    /// <summary>
    /// Logins are derived from the customer ID, so no two customers in one database share one.
    /// </summary>
    static string Login(int customer)
    {
        return "login" + customer;
    }

    static void Attrib(int service, int customer, int? period, string name, string value, string evalName, string evalValue)
    {
        // EvaluateType 0 and OrderId 1 are fixed; a null period goes as a NULL PeriodID through
        // Db.Scalar.
        Sql(@"INSERT INTO CustomAttribs (ServiceID, CustomerID, PeriodID, AttribName, AttribValue, EvaluateAttribName, EvaluateType, EvaluateValue, OrderId)
            VALUES (@p0, @p1, @p2, @p3, @p4, @p5, 0, @p6, 1)", service, customer, period, name, value, evalName, evalValue);
    }

    /// <summary>
    /// pairs alternates attribute name and value; an odd length throws on the missing value.
    /// </summary>
    static RadiusPacket Packet(PacketType type, string login, params object[] pairs)
    {
        // Identifier 1 and a 16-byte authenticator; the client's secret and IP are what Business
        // sees as the sender.
        RadiusPacket packet = new RadiusPacket(type, 1, new byte[16]) { Client = new ClientInfo { IP = "127.0.0.1", Secret = "secret" } };
        Add(packet, "User-Name", login);
        // User-Name is always added first, then each pair in order.
        for (int i = 0; i < pairs.Length; i += 2)
            Add(packet, (string)pairs[i], pairs[i + 1]);
        return packet;
    }

    static void Add(RadiusPacket packet, string name, object value)
    {
        Evolynx.RADIUS.Common.Attribute a = Evolynx.RADIUS.Common.Dictionary.GetAttrib(name);
        // byte[] values are stored raw; anything else must be a string, which SetValue converts to
        // the attribute's type.
        if (value is byte[])
            a.Value = (byte[])value;
        else
            a.SetValue((string)value);
        packet.Attributes.Add(a);
    }

    // The password goes as CHAP, answered to the packet's authenticator.
    int Authenticate(RadiusPacket packet, string password)
    {
        // CHAP response: identifier 9 followed by MD5 of identifier, password and the request
        // authenticator, which serves as the challenge since no CHAP-Challenge is sent.
        using (MD5 md5 = MD5.Create())
            Add(packet, "CHAP-Password", new byte[] { 9 }.Concat(md5.ComputeHash(new byte[] { 9 }.Concat(Encoding.UTF8.GetBytes(password)).Concat(packet.Authenticator).ToArray())).ToArray());
        return business.Authenticate(packet);
    }

    int Auth(string login, string password = "pw", params object[] pairs)
    {
        return Authenticate(Packet(PacketType.AccessRequest, login, pairs), password);
    }

    static string Reply(RadiusPacket packet, string name)
    {
        // Returns the first matching reply attribute as text, or null when Business added none,
        // which the absence checks rely on.
        return packet.ReplyAttributes.Where(a => a.Name == name).Select(a => a.ToString()).FirstOrDefault();
    }

    void Start(string login, string session)
    {
        business.AccountingStart(Packet(PacketType.AccountingRequest, login, "NAS-IP-Address", "127.0.0.1", "NAS-Port", "3",
            "Framed-IP-Address", "10.8.0.1", "Acct-Session-Id", session));
    }

    /// <summary>
    /// Time and octet counts go as strings and are parsed by the attribute types.
    /// </summary>
    void Stop(string login, string session, string seconds, string inOctets, string outOctets)
    {
        business.AccountingStop(Packet(PacketType.AccountingRequest, login, "NAS-IP-Address", "127.0.0.1", "Acct-Session-Id", session,
            "Acct-Session-Time", seconds, "Acct-Input-Octets", inOctets, "Acct-Output-Octets", outOctets));
    }

    /// <summary>
    /// Walks attributes after the 20-byte RADIUS header, each laid out as type, length, value, and
    /// returns the first type-1 value, or null if there is none.
    /// </summary>
    static string UserName(byte[] packet)
    {
        for (int i = 20; i < packet.Length; i += packet[i + 1])
            if (packet[i] == 1)
                return Encoding.UTF8.GetString(packet, i + 2, packet[i + 1] - 2);
        return null;
    }

    /// <summary>
    /// null values become DBNull in Db.Scalar; the result is the first column of the first row.
    /// </summary>
    static object Sql(string sql, params object[] values)
    {
        return Db.Scalar(cs, sql, values);
    }

    static DataTable Table(string sql, params object[] values)
    {
        DataTable table = new DataTable();
        // Parameters use the same @p0, @p1 naming as Sql, so queries can switch between the two
        // helpers.
        using (SqlDataAdapter adapter = new SqlDataAdapter(sql, cs))
        {
            for (int i = 0; i < values.Length; i++)
                adapter.SelectCommand.Parameters.AddWithValue("@p" + i, values[i]);
            adapter.Fill(table);
        }
        return table;
    }
}
