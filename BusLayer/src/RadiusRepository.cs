/*
 * Reads and writes the RADIUS server's SQL Server tables: logins with their customers and
 * services, network clients, custom attributes, surcharges, the Connected session table, Usage
 * rows, packet and error logs, and email notification flags. Every public method goes through the
 * private helpers Query, Scalar and Execute, each of which opens its own connection through Open,
 * binds parameters built by P and disposes everything before returning, so no connection or
 * transaction spans two calls. Connected rows are inserted by AddConnectedUser, refreshed by
 * UpdateConnectedUser and deleted by AddDisconnectRecord, and GetDisconnectedUsers finds the ones
 * whose LastUpdate has gone stale.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Configuration;
using System.Data.SqlClient;
using System.Linq;
using BusLayer;
using Evolynx.RADIUS.Common;
using Evolynx.RADIUS.Common.Enums;

namespace RadiusDb
{
    // The business layer's data access: the web site's database, through the host's connection string MelretroRADIUS.
    public class RadiusRepository
    {
        /// <summary>
        /// Fills the LoginInfo from the matching login row. If no row matches, the object comes
        /// back as constructed, and the pool step is skipped because useIPPool stays false.
        /// </summary>
        public LoginInfo GetLoginInfo(string LoginID, string DialedNumber)
        {
            LoginInfo info = new LoginInfo();
            int companyID = 0;
            bool useIPPool = false;
            // The Connections subquery counts the customer's rows in Connected, that is, the
            // sessions open at the moment of the read.
            Query(@"SELECT L.LoginID, L.Password, L.IP, C.ID AS CustomerID, C.MaxConn, C.EndDate, C.Disable, C.Deleted, C.Balance,
                        C.CompanyID, C.Use_IP_Pool, S.ID AS ServiceID, S.StartTime, S.EndTime, S.MinuteFee, S.MinTime, S.KByteFee,
                        S.MinuteFee2, S.MinTime2, S.BillingModel, S.Disable AS ServiceDisable, S.EAPType, S.EnableSurcharges, S.IsVoIP,
                        (SELECT COUNT(*) FROM Connected WITH (NOLOCK) WHERE CustomerID = C.ID) AS Connections
                    FROM Logins AS L WITH (NOLOCK) JOIN Customers AS C WITH (NOLOCK) ON C.ID = L.CustomerID
                    LEFT JOIN Services AS S WITH (NOLOCK) ON S.ID = C.ServiceID WHERE L.LoginID = @LoginID",
                r =>
                {
                    info.LoginID = (string)r["LoginID"];
                    info.Password = Convert.ToString(r["Password"]);
                    info.IP = Convert.ToString(r["IP"]);
                    info.CustomerID = (int)r["CustomerID"];
                    info.MaxConn = (int)r["MaxConn"];
                    // A NULL EndDate comes back as DateTime.MinValue, not as null.
                    info.EndDate = r["EndDate"] as DateTime? ?? DateTime.MinValue;
                    // A deleted customer is reported as disabled, so callers need to check only
                    // one flag.
                    info.Disable = (bool)r["Disable"] || (bool)r["Deleted"];
                    info.Balance = (decimal)r["Balance"];
                    info.Connections = (int)r["Connections"];
                    companyID = (int)r["CompanyID"];
                    useIPPool = (bool)r["Use_IP_Pool"];
                    // The service columns come from a LEFT JOIN and are DBNull when the customer
                    // has no service, so the casts below would fail. The lambda stops here and
                    // leaves the service fields at their defaults.
                    if (r["ServiceID"] is DBNull)
                        return;
                    info.ServiceID = (int)r["ServiceID"];
                    // Empty or NULL period bounds widen to the whole day.
                    info.StartTime = Time(r["StartTime"], "00:00:00");
                    info.EndTime = Time(r["EndTime"], "23:59:59");
                    info.MinuteFee = (decimal)r["MinuteFee"];
                    info.MinTime = (int)r["MinTime"];
                    info.KByteFee = (decimal)r["KByteFee"];
                    info.MinuteFee2 = (decimal)r["MinuteFee2"];
                    info.MinTime2 = (int)r["MinTime2"];
                    info.BillingModel = (short)r["BillingModel"];
                    info.ServiceDisable = (bool)r["ServiceDisable"];
                    info.EAPType = (short)r["EAPType"];
                    info.EnableSurcharges = (bool)r["EnableSurcharges"];
                    info.IsVoIP = (bool)r["IsVoIP"];
                }, P("@LoginID", LoginID ?? string.Empty));
            // For a VoIP service, the price of the longest matching country code replaces both
            // per-minute fees. When no code matches, the service's own fees stay.
            if (info.IsVoIP && !string.IsNullOrEmpty(DialedNumber))
            {
                decimal? price = VoIPPrice(info.ServiceID, DialedNumber);
                if (price.HasValue)
                    info.MinuteFee = info.MinuteFee2 = price.Value;
            }
            // Convert.ToString turns DBNull into an empty string, so an empty IP means the login
            // has no fixed address. The pool address with the lowest ID that no Connected row uses
            // is picked. When none is free, Scalar returns null and the IP stays empty. The
            // address counts as taken only once a Connected row carries it.
            if (info.IP == string.Empty && useIPPool)
            {
                info.IP = Convert.ToString(Scalar(@"SELECT TOP 1 IP FROM IPPools WITH (NOLOCK) WHERE CompanyID = @CompanyID
                    AND IP NOT IN (SELECT IP FROM Connected WITH (NOLOCK) WHERE IP IS NOT NULL) ORDER BY ID", P("@CompanyID", companyID)));
            }
            return info;
        }

        // The price of the longest country code that begins the dialed number.
        private decimal? VoIPPrice(int serviceID, string dialedNumber)
        {
            // code holds the longest prefix found so far and price holds its price. Example: for
            // dialed number 44207 with rows 4 and 44, both rows match and 44 wins because it is
            // longer.
            string code = null;
            decimal price = 0;
            Query("SELECT CountryCode, Price FROM VoIPPrices WITH (NOLOCK) WHERE ServiceID = @ServiceID", r =>
            {
                string c = Convert.ToString(r["CountryCode"]);
                if (dialedNumber.StartsWith(c) && (code == null || c.Length > code.Length))
                {
                    code = c;
                    price = (decimal)r["Price"];
                }
            }, P("@ServiceID", serviceID));
            // Null means no prefix matched, which tells callers to keep the service fees.
            return code == null ? (decimal?)null : price;
        }

        // The service's and the customer's attributes in OrderId order: those for all periods and those of the current period.
        public HybridDictionary LoadCustomAttribs(int ServiceID, int CustomerID)
        {
            // Entries are keyed by the row ID, and each value is built from the attribute and
            // evaluation columns.
            HybridDictionary attribs = new HybridDictionary();
            // Rows with no PeriodID apply at any time. Other rows apply only to the period that
            // CurrentPeriod returns, and that period is computed on its own connection before this
            // query runs.
            Query(@"SELECT ID, AttribName, AttribValue, EvaluateAttribName, EvaluateType, EvaluateValue FROM CustomAttribs WITH (NOLOCK)
                    WHERE (ServiceID = @ServiceID OR CustomerID = @CustomerID) AND (PeriodID IS NULL OR PeriodID = @PeriodID) ORDER BY OrderId, ID",
                r => attribs.Add(r["ID"], new CustomAttrib(Convert.ToString(r["AttribName"]), Convert.ToString(r["AttribValue"]),
                    Convert.ToString(r["EvaluateAttribName"]), (EvaluationType)(int)r["EvaluateType"], Convert.ToString(r["EvaluateValue"]))),
                P("@ServiceID", ServiceID), P("@CustomerID", CustomerID), P("@PeriodID", CurrentPeriod(ServiceID)));
            return attribs;
        }

        // 1 inside the service's StartTime..EndTime, 2 outside, as Business counts periods.
        private int CurrentPeriod(int serviceID)
        {
            // Stays 2 when the service row is missing.
            int period = 2;
            Query("SELECT StartTime, EndTime FROM Services WITH (NOLOCK) WHERE ID = @ID", r =>
            {
                TimeSpan now = DateTime.Now.TimeOfDay;
                // Compares today's time of day with both bounds, inclusive. Example: with bounds
                // 08:00 and 18:00, 12:30 gives 1 and 19:00 gives 2. A window whose start is later
                // than its end, such as 22:00 to 06:00, never matches, so it always gives 2.
                if (DateTime.Parse(Time(r["StartTime"], "00:00:00")).TimeOfDay <= now && now <= DateTime.Parse(Time(r["EndTime"], "23:59:59")).TimeOfDay)
                    period = 1;
            }, P("@ID", serviceID));
            return period;
        }

        /// <summary>
        /// Returns the service's surcharges keyed by row ID, read in OrderId then ID order. Unlike
        /// custom attributes, they have no period filter.
        /// </summary>
        public HybridDictionary LoadSurcharges(int ServiceID)
        {
            HybridDictionary surcharges = new HybridDictionary();
            Query(@"SELECT ID, Surcharge, SurchargeType, EvaluateAttribName, EvaluateType, EvaluateValue FROM Surcharges WITH (NOLOCK)
                    WHERE ServiceID = @ServiceID ORDER BY OrderId, ID",
                r => surcharges.Add(r["ID"], new Surcharge((decimal)r["Surcharge"], (int)r["SurchargeType"], Convert.ToString(r["EvaluateAttribName"]),
                    (EvaluationType)(int)r["EvaluateType"], Convert.ToString(r["EvaluateValue"]))),
                P("@ServiceID", ServiceID));
            return surcharges;
        }

        public ClientCollection LoadClients()
        {
            ClientCollection clients = new ClientCollection();
            // Loads every row of Clients with no filter. IncomingPort is cast directly, so the
            // column must not be NULL.
            Query("SELECT IP, Secret, Name, IncomingPort FROM Clients WITH (NOLOCK)", r => clients.Add(new ClientInfo
            {
                IP = Convert.ToString(r["IP"]),
                Secret = Convert.ToString(r["Secret"]),
                Name = Convert.ToString(r["Name"]),
                IncomingPort = (int)r["IncomingPort"]
            }));
            return clients;
        }

        // The passwords are left out.
        public void LogPacket(RadiusPacket Packet, string TargetIP)
        {
            // Builds the text from every attribute except User-Password and CHAP-Password, each as
            // Name=value and joined by "; ".
            string attribs = string.Join("; ", Packet.Attributes.Where(a => a.Code != (byte)AttributeCodes.UserPassword && a.Code != (byte)AttributeCodes.ChapPassword)
                .Select(a => a.Name + "=" + a));
            // An empty TargetIP and a missing client are both stored as NULL. The attribute text
            // is cut to its first 4000 characters.
            Execute(@"INSERT INTO PacketLog ([Date], PacketType, ClientIP, UserName, TargetIP, Length, Attributes)
                      VALUES (@Date, @PacketType, @ClientIP, @UserName, @TargetIP, @Length, @Attributes)",
                P("@Date", DateTime.Now), P("@PacketType", Packet.Code.ToString()), P("@ClientIP", Packet.Client == null ? null : Packet.Client.IP),
                P("@UserName", Packet.GetUserName()), P("@TargetIP", TargetIP == string.Empty ? null : TargetIP), P("@Length", Packet.Length),
                P("@Attributes", attribs.Length > 4000 ? attribs.Substring(0, 4000) : attribs));
        }

        public long WriteError(string Message, long ErrorID)
        {
            // Both statements run in one batch, so SCOPE_IDENTITY returns the ID of this insert.
            // It comes back as a decimal and is converted to long.
            return Convert.ToInt64(Scalar("INSERT INTO ErrorLog ([Date], ErrorID, Message) VALUES (@Date, @ErrorID, @Message); SELECT SCOPE_IDENTITY()",
                P("@Date", DateTime.Now), P("@ErrorID", ErrorID), P("@Message", Message)));
        }

        public void ClearErrorLog()
        {
            // Removes every ErrorLog row.
            Execute("DELETE FROM ErrorLog");
        }

        // The session joins Connected; the customer's first login is noted and, where the service says so, its service starts now.
        public void AddConnectedUser(AccountingInfo Info)
        {
            // If the login is unknown, these keep their defaults, and the Connected row is
            // inserted with CustomerID 0.
            int customerID = 0;
            bool firstLogin = false, activate = false;
            int duration = 0;
            string durationType = null;
            Query(@"SELECT C.ID, C.FirstLoginDate, S.Activate_On_First_Login, S.Duration, S.DurationType FROM Logins AS L WITH (NOLOCK)
                    JOIN Customers AS C WITH (NOLOCK) ON C.ID = L.CustomerID LEFT JOIN Services AS S WITH (NOLOCK) ON S.ID = C.ServiceID
                    WHERE L.LoginID = @LoginID", r =>
            {
                customerID = (int)r["ID"];
                // A NULL FirstLoginDate means the customer has never logged in before.
                firstLogin = r["FirstLoginDate"] is DBNull;
                // The service columns come from a LEFT JOIN, so NULLs fall back to false and 0.
                activate = r["Activate_On_First_Login"] as bool? ?? false;
                duration = r["Duration"] as int? ?? 0;
                durationType = Convert.ToString(r["DurationType"]);
            }, P("@LoginID", Str(Info.LoginID)));
            // One timestamp is used for the session start, LastUpdate, FirstLoginDate and
            // StartDate, so the four values match exactly.
            DateTime now = DateTime.Now;
            Execute(@"INSERT INTO Connected (LoginID, CustomerID, IP, NasIP, NasPort, AcctSessionId, StartTime, LastUpdate)
                      VALUES (@LoginID, @CustomerID, @IP, @NasIP, @NasPort, @AcctSessionId, @Now, @Now)",
                P("@LoginID", Str(Info.LoginID)), P("@CustomerID", customerID), P("@IP", Str(Info.IP)), P("@NasIP", Str(Info.NasIP)),
                P("@NasPort", Str(Info.NasPort)), P("@AcctSessionId", Str(Info.AcctSessionId)), P("@Now", now));
            // Set only on the first login. Later sessions leave the date alone.
            if (firstLogin)
                Execute("UPDATE Customers SET FirstLoginDate = @Now WHERE ID = @ID", P("@Now", now), P("@ID", customerID));
            if (firstLogin && activate)
            {
                // H means hours, M means minutes, and any other value, including empty, means
                // days. Example: Duration 30 with type D ends 30 days from now, and 5 with H ends
                // five hours from now.
                DateTime end = durationType == "H" ? now.AddHours(duration) : durationType == "M" ? now.AddMinutes(duration) : now.AddDays(duration);
                Execute("UPDATE Customers SET StartDate = @Now, EndDate = @End WHERE ID = @ID", P("@Now", now), P("@End", end), P("@ID", customerID));
            }
        }

        public void UpdateConnectedUser(AccountingInfo Info)
        {
            // The row is found by LoginID and AcctSessionId together. If no row matches, nothing
            // changes. The unsigned counters are cast to long for the bigint columns.
            Execute(@"UPDATE Connected SET LastUpdate = @Now, TotalTime = @TotalTime, InOctets = @InOctets, OutOctets = @OutOctets
                      WHERE LoginID = @LoginID AND AcctSessionId = @AcctSessionId",
                P("@Now", DateTime.Now), P("@TotalTime", (long)Info.TotalTime), P("@InOctets", (long)Info.InOctets), P("@OutOctets", (long)Info.OutOctets),
                P("@LoginID", Str(Info.LoginID)), P("@AcctSessionId", Str(Info.AcctSessionId)));
        }

        public void AddDisconnectRecord(AccountingInfo Info)
        {
            // Deletes the matching session row only. The Usage row is written separately by
            // ApplyStopRecord.
            Execute("DELETE FROM Connected WHERE LoginID = @LoginID AND AcctSessionId = @AcctSessionId",
                P("@LoginID", Str(Info.LoginID)), P("@AcctSessionId", Str(Info.AcctSessionId)));
        }

        // Writes the Usage row of a finished session and fills what Business bills from. Info.StartTime is the time of the
        // session's last accounting packet, Info.TotalTime its length; the units are seconds when BySeconds, else whole minutes.
        public void ApplyStopRecord(ref AccountingInfo Info)
        {
            // A lambda cannot capture a ref parameter, so the work is done on a local copy and
            // assigned back at the end. The early return below skips that assignment.
            AccountingInfo info = Info;
            string start = null, end = null;
            // The inner JOIN on Services means a customer without a service yields no row, so
            // start stays null.
            Query(@"SELECT C.ID, S.ID AS ServiceID, S.StartTime, S.EndTime, S.MinuteFee, S.MinuteFee2, S.KByteFee, S.EnableSurcharges
                    FROM Logins AS L WITH (NOLOCK) JOIN Customers AS C WITH (NOLOCK) ON C.ID = L.CustomerID
                    JOIN Services AS S WITH (NOLOCK) ON S.ID = C.ServiceID WHERE L.LoginID = @LoginID", r =>
            {
                info.CustomerID = (int)r["ID"];
                info.ServiceID = (int)r["ServiceID"];
                start = Time(r["StartTime"], "00:00:00");
                end = Time(r["EndTime"], "23:59:59");
                // Negative fees are clamped to zero.
                info.MinuteFee1 = Math.Max(0, (decimal)r["MinuteFee"]);
                info.MinuteFee2 = Math.Max(0, (decimal)r["MinuteFee2"]);
                info.KByteFee = (decimal)r["KByteFee"];
                info.EnableSurcharges = (bool)r["EnableSurcharges"];
            }, P("@LoginID", Str(info.LoginID)));
            // With no login or no service, no Usage row is written and no fields are filled.
            if (start == null)
                return;
            if (info.IsVoIP && !string.IsNullOrEmpty(info.DialedNumber))
            {
                decimal? price = VoIPPrice(info.ServiceID, info.DialedNumber);
                if (price.HasValue)
                    info.MinuteFee1 = info.MinuteFee2 = price.Value;
            }
            // The session runs back from the last packet time. Example: stop at 10:05:00 with
            // TotalTime 600 gives a start of 09:55:00.
            DateTime stop = info.StartTime, from = stop.AddSeconds(-info.TotalTime);
            TimeSpan periodStart = DateTime.Parse(start).TimeOfDay, periodEnd = DateTime.Parse(end).TimeOfDay;
            int seconds1 = 0, seconds2 = 0;
            // Walks the session in pieces cut at each day's period start, period end and midnight.
            // A piece inside [start, end) counts toward period 1 and any other piece toward period
            // 2. Example: with a period of 08:00 to 18:00, a session from 17:50 to 18:20 gives 600
            // seconds to period 1, then runs to the midnight boundary capped at the stop, giving
            // 1200 seconds to period 2.
            for (DateTime t = from; t < stop; )
            {
                DateTime p1 = t.Date + periodStart, p2 = t.Date + periodEnd;
                // Before the period start, jump to the start. Inside the period, jump to the end.
                // After the period, jump to the next midnight.
                DateTime next = t < p1 ? p1 : t < p2 ? p2 : t.Date.AddDays(1);
                if (next > stop)
                    next = stop;
                if (t >= p1 && t < p2)
                    seconds1 += (int)(next - t).TotalSeconds;
                else
                    seconds2 += (int)(next - t).TotalSeconds;
                t = next;
            }
            // Rounds up to whole minutes unless billing is by seconds. Example: 61 seconds gives 2
            // minutes, 60 gives 1, and 0 gives 0.
            info.Seconds1 = info.BySeconds ? seconds1 : (seconds1 + 59) / 60;
            info.Seconds2 = info.BySeconds ? seconds2 : (seconds2 + 59) / 60;
            // Rounds the total traffic up to kilobytes. Example: 1025 octets gives 2.
            info.Bandwidth = (int)((info.InOctets + info.OutOctets + 1023) / 1024);
            // The Minutes columns hold seconds when BySeconds is set. Download is stored from
            // OutOctets and Upload from InOctets.
            Execute(@"INSERT INTO [Usage] (CustomerID, LoginID, NasIP, NasPort, IP, AcctSessionId, CallingStationID, DialedNumber, StartTime,
                          StopTime, Minutes, Minutes2, Download, Upload, TerminationCause)
                      VALUES (@CustomerID, @LoginID, @NasIP, @NasPort, @IP, @AcctSessionId, @CallingStationID, @DialedNumber, @StartTime,
                          @StopTime, @Minutes, @Minutes2, @Download, @Upload, @TerminationCause)",
                P("@CustomerID", info.CustomerID), P("@LoginID", Str(info.LoginID)), P("@NasIP", Str(info.NasIP)), P("@NasPort", Str(info.NasPort)),
                P("@IP", Str(info.IP)), P("@AcctSessionId", Str(info.AcctSessionId)), P("@CallingStationID", Str(info.CallingStationID)),
                P("@DialedNumber", Str(info.DialedNumber)), P("@StartTime", from), P("@StopTime", stop), P("@Minutes", info.Seconds1),
                P("@Minutes2", info.Seconds2), P("@Download", (long)info.OutOctets), P("@Upload", (long)info.InOctets),
                P("@TerminationCause", (long)info.TerminationCause));
            Info = info;
        }

        // Called right after ApplyStopRecord: the amount is also the cost of the customer's last Usage row.
        public void DeductBalance(int CustomerID, decimal Amount)
        {
            // Both updates run in one batch. Cost goes on the customer's Usage row with the
            // highest ID, so no other Usage row for that customer may be inserted between
            // ApplyStopRecord and this call.
            Execute(@"UPDATE Customers SET Balance = Balance - @Amount WHERE ID = @CustomerID;
                      UPDATE [Usage] SET Cost = @Amount WHERE ID = (SELECT MAX(ID) FROM [Usage] WHERE CustomerID = @CustomerID)",
                P("@Amount", Amount), P("@CustomerID", CustomerID));
        }

        // Sessions with no accounting packet for longer than the interim interval (seconds).
        public List<AccountingInfo> GetDisconnectedUsers(int Interval)
        {
            List<AccountingInfo> users = new List<AccountingInfo>();
            // The cutoff is now minus Interval. Example: an Interval of 600 at 12:00 selects rows
            // last updated before 11:50. The rows are only read here, not removed. The session
            // time passed in is LastUpdate.
            Query("SELECT * FROM Connected WITH (NOLOCK) WHERE LastUpdate < @Before", r =>
            {
                AccountingInfo info = new AccountingInfo((string)r["LoginID"], Convert.ToString(r["NasIP"]), Convert.ToString(r["NasPort"]),
                    Convert.ToString(r["IP"]), Convert.ToString(r["AcctSessionId"]), (DateTime)r["LastUpdate"]);
                info.CustomerID = (int)r["CustomerID"];
                info.TotalTime = (uint)(int)r["TotalTime"];
                info.InOctets = (ulong)(long)r["InOctets"];
                info.OutOctets = (ulong)(long)r["OutOctets"];
                users.Add(info);
            }, P("@Before", DateTime.Now.AddSeconds(-Interval)));
            return users;
        }

        public List<ConnectedInfo> GetConnectedUsers()
        {
            List<ConnectedInfo> users = new List<ConnectedInfo>();
            // The inner JOIN on Services leaves out sessions whose customer has no service.
            Query(@"SELECT Co.LoginID, Co.IP, Co.NasIP, Co.NasPort, Co.AcctSessionId, Co.StartTime, C.Balance, C.EndDate,
                        S.StartTime AS ServiceStart, S.EndTime AS ServiceEnd, S.MinuteFee, S.KByteFee, S.MinuteFee2, S.BillingModel
                    FROM Connected AS Co WITH (NOLOCK) JOIN Customers AS C WITH (NOLOCK) ON C.ID = Co.CustomerID
                    JOIN Services AS S WITH (NOLOCK) ON S.ID = C.ServiceID", r => users.Add(new ConnectedInfo
            {
                LoginID = (string)r["LoginID"],
                IP = Convert.ToString(r["IP"]),
                NasIP = Convert.ToString(r["NasIP"]),
                NASPort = Convert.ToString(r["NasPort"]),
                AcctSessionId = Convert.ToString(r["AcctSessionId"]),
                StartTime = (DateTime)r["StartTime"],
                Balance = (decimal)r["Balance"],
                ExpirationDate = r["EndDate"] as DateTime? ?? DateTime.MinValue,
                ServiceStart = Time(r["ServiceStart"], "00:00:00"),
                ServiceEnd = Time(r["ServiceEnd"], "23:59:59"),
                MinuteFee = (decimal)r["MinuteFee"],
                KByteFee = (decimal)r["KByteFee"],
                MinuteFee2 = (decimal)r["MinuteFee2"],
                BillingModel = (short)r["BillingModel"]
            }));
            return users;
        }

        // A customer no longer due a notification (balance back at the limit, end date beyond the notice days) may get the next one.
        public void RunMaintenance()
        {
            // Clears Email_Sent so the customer can be mailed again when next due. The settings
            // are read at call time.
            Settings.NotificationSection n = Settings.Instance.Notifications;
            // A negative notice period is clamped to zero, so the date cutoff never lies in the
            // past.
            Execute(@"UPDATE Customers SET Email_Sent = 0 WHERE Email_Sent = 1 AND Balance >= @Limit AND (EndDate IS NULL OR EndDate >= @Until)",
                P("@Limit", n.Credit_Lessthan), P("@Until", DateTime.Now.AddDays(Math.Max(0, n.Days_Befor))));
        }

        // Addresses not yet mailed of active customers: 1, a debit balance under the notification amount; 2, service ending within the notification days.
        public List<string> GetNotificationEmails(int Type)
        {
            List<string> emails = new List<string>();
            // Only customers whose EndDate is still in the future qualify. Type 1 also needs
            // BillingModel 1, so customers without a service drop out through the LEFT JOIN. Types
            // other than 1 and 2 match nothing.
            Query(@"SELECT C.Email FROM Customers AS C WITH (NOLOCK) LEFT JOIN Services AS S WITH (NOLOCK) ON S.ID = C.ServiceID
                    WHERE C.Disable = 0 AND C.Deleted = 0 AND C.Email_Sent = 0 AND C.Email <> '' AND C.EndDate > @Now
                    AND ((@Type = 1 AND S.BillingModel = 1 AND C.Balance < @Limit) OR (@Type = 2 AND C.EndDate < @Until))",
                r => emails.Add((string)r["Email"]),
                P("@Now", DateTime.Now), P("@Type", Type), P("@Limit", Settings.Instance.Notifications.Credit_Lessthan),
                P("@Until", DateTime.Now.AddDays(Settings.Instance.Notifications.Days_Befor)));
            return emails;
        }

        // Business hands each address between two copies of one (hidden) string, so every split with equal ends is tried:
        // the item as it is, and each middle part left between an equal beginning and end.
        public void MarkEmailsSent(List<string> Emails)
        {
            // Runs one UPDATE per item, each on its own connection.
            foreach (string item in Emails)
            {
                List<SqlParameter> emails = new List<SqlParameter> { P("@Email0", item) };
                // Example: for xyabcxy, k=2 finds xy at both ends and adds abc. Keeping 2k below
                // the length keeps every middle part at least one character long.
                for (int k = 1; 2 * k < item.Length; k++)
                    if (item.Substring(0, k) == item.Substring(item.Length - k))
                        emails.Add(P("@Email" + emails.Count, item.Substring(k, item.Length - 2 * k)));
                // Parameter names come from the running count, so the IN list names every
                // candidate while the values stay parameterised.
                Execute("UPDATE Customers SET Email_Sent = 1 WHERE Email IN (" + string.Join(", ", emails.Select(e => e.ParameterName)) + ")", emails.ToArray());
            }
        }

        private static string Time(object value, string empty)
        {
            // Convert.ToString gives an empty string for both null and DBNull, and either is
            // replaced by the default.
            string s = Convert.ToString(value);
            return s == string.Empty ? empty : s;
        }

        private static string Str(string s)
        {
            // Turns a null string into an empty string, so these fields are stored as empty
            // strings rather than NULL.
            return s ?? string.Empty;
        }

        private static SqlParameter P(string name, object value)
        {
            // A parameter whose Value is null is treated as not supplied, so a null value is sent
            // as DBNull to bind SQL NULL.
            return new SqlParameter(name, value ?? DBNull.Value);
        }

        private static SqlConnection Open()
        {
            // If the MelretroRADIUS connection string is missing, the call fails here before any
            // SQL runs.
            SqlConnection connection = new SqlConnection(ConfigurationManager.ConnectionStrings["MelretroRADIUS"].ConnectionString);
            connection.Open();
            return connection;
        }

        private static void Query(string sql, Action<SqlDataReader> row, params SqlParameter[] parameters)
        {
            using (SqlConnection connection = Open())
            using (SqlCommand command = new SqlCommand(sql, connection))
            {
                // The parameter objects join this command's collection. Each call site builds new
                // ones through P.
                command.Parameters.AddRange(parameters);
                // The callback runs once per row while the reader sits on that row, so it must
                // read its values before returning. The reader and connection close when the loop
                // ends.
                using (SqlDataReader reader = command.ExecuteReader())
                    while (reader.Read())
                        row(reader);
            }
        }

        private static object Scalar(string sql, params SqlParameter[] parameters)
        {
            using (SqlConnection connection = Open())
            using (SqlCommand command = new SqlCommand(sql, connection))
            {
                command.Parameters.AddRange(parameters);
                // Returns the first column of the first row, or null when the batch returns no
                // rows.
                return command.ExecuteScalar();
            }
        }

        private static void Execute(string sql, params SqlParameter[] parameters)
        {
            using (SqlConnection connection = Open())
            using (SqlCommand command = new SqlCommand(sql, connection))
            {
                command.Parameters.AddRange(parameters);
                // The affected-row count is discarded, so an UPDATE or DELETE that matches nothing
                // passes silently.
                command.ExecuteNonQuery();
            }
        }
    }
}
