// The host's part for the business layer, as the RADIUS server would do it: loads the clients and the Settings row,
// then turns lines from standard input into packets from a NAS on 127.0.0.1 and prints Business's answers:
//   auth LOGIN PASSWORD [Name=Value ...]             Authenticate (the password hidden as PAP with the client's secret)
//   acct start|stop|interim LOGIN [Name=Value ...]   AccountingStart, AccountingStop, AccountingOther
//   maintenance | notify | clearlog                  ScheduledMaintenance, NotifyByEmail, TruncateErrorLog
// A value written 0x... is taken as raw bytes. Settings.Instance.BusLayerCode stays 0 here.
using System;
using System.Configuration;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using BusLayer;
using Evolynx.RADIUS.Common;
using Evolynx.RADIUS.Common.Enums;

static class Program
{
    /// <summary>
    /// Identifier for every packet NewPacket builds. Being a byte, it wraps from 255 back to 0, so
    /// identifiers repeat after 256 commands.
    /// </summary>
    static byte identifier;

    static void Main()
    {
        // Passing true sends the trace output, which Business writes through, to standard error.
        Trace.Listeners.Add(new ConsoleTraceListener(true));
        Business business = new Business();
        Settings.Instance.Clients = business.LoadClients();
        LoadSettings();
        Console.WriteLine(Settings.Instance.Clients.Count + " clients loaded");
        string line;
        while ((line = Console.ReadLine()) != null)
        {
            // Removing empty entries lets several spaces separate words; a blank line gives no
            // words and is skipped.
            string[] words = line.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            if (words.Length == 0)
                continue;
            // A failing command, whether from a missing word, a bad value or a database error,
            // prints one line and the loop goes on to the next input.
            try
            {
                Run(business, words);
            }
            catch (Exception ex)
            {
                // Newlines are replaced so each error stays on one output line.
                Console.WriteLine("error:" + Utilities.GetAllErrorMessages(ex).Replace(Environment.NewLine, " "));
            }
        }
    }

    static void Run(Business business, string[] words)
    {
        switch (words[0])
        {
            case "auth":
                // words[1] is the login and words[2] the password; Name=Value pairs begin at
                // words[3].
                RadiusPacket request = NewPacket(PacketType.AccessRequest, words[1], words.Skip(3));
                // The password is added after NewPacket because hiding it needs the packet's
                // authenticator and client.
                request.Attributes.Add(HidePassword(request, words[2]));
                int answer = business.Authenticate(request);
                // Only 1 means accept; 0 and any other value from the password check print reject.
                Console.WriteLine(answer == 1 ? "accept" : "reject");
                foreach (Evolynx.RADIUS.Common.Attribute a in request.ReplyAttributes)
                    Console.WriteLine("  " + a.Name + "=" + a);
                return;
            case "acct":
                // Here words[1] is the kind and words[2] the login, so the pairs again start at
                // words[3].
                RadiusPacket packet = NewPacket(PacketType.AccountingRequest, words[2], words.Skip(3));
                if (words[1] == "start")
                    business.AccountingStart(packet);
                else if (words[1] == "stop")
                    business.AccountingStop(packet);
                else if (words[1] == "interim")
                    business.AccountingOther(packet);
                else
                    throw new ArgumentException("acct start|stop|interim LOGIN [Name=Value ...]");
                // auth returns before this point because it has already printed its own answer,
                // while the other commands end by printing done.
                break;
            case "maintenance":
                // Neither method reads its State argument.
                business.ScheduledMaintenance(null);
                break;
            case "notify":
                business.NotifyByEmail(null);
                break;
            case "clearlog":
                business.TruncateErrorLog();
                break;
            default:
                throw new ArgumentException("unknown command " + words[0]);
        }
        Console.WriteLine("done");
    }

    static RadiusPacket NewPacket(PacketType type, string login, System.Collections.Generic.IEnumerable<string> pairs)
    {
        byte[] authenticator = new byte[16];
        new Random().NextBytes(authenticator);
        // The post-increment gives the first packet identifier 0.
        RadiusPacket packet = new RadiusPacket(type, identifier++, authenticator);
        packet.Client = Settings.Instance.Clients.GetClient("127.0.0.1");
        // User-Name always comes first, followed by the pairs in the order they were typed.
        foreach (string pair in new[] { "User-Name=" + login }.Concat(pairs))
        {
            int eq = pair.LastIndexOf('=');   // names that Business reads by hidden strings end in '='
            // A pair without '=' gives eq of -1, and Substring then throws, which the loop in Main
            // reports.
            Evolynx.RADIUS.Common.Attribute a = Evolynx.RADIUS.Common.Dictionary.GetAttrib(pair.Substring(0, eq));
            string value = pair.Substring(eq + 1);
            // Example: 0x0A0B has length 6, which gives (6-2)/2 = 2 bytes, 0x0A and 0x0B; the
            // integer division drops an odd trailing digit.
            if (value.StartsWith("0x"))
                a.Value = Enumerable.Range(0, (value.Length - 2) / 2).Select(i => Convert.ToByte(value.Substring(2 + 2 * i, 2), 16)).ToArray();
            else
                a.SetValue(value);
            packet.Attributes.Add(a);
        }
        return packet;
    }

    // User-Password as a NAS sends it (RFC 2865 5.2).
    static Evolynx.RADIUS.Common.Attribute HidePassword(RadiusPacket packet, string password)
    {
        // A null Secret is hashed as no bytes instead of throwing.
        byte[] secret = Encoding.ASCII.GetBytes(packet.Client.Secret ?? string.Empty);
        byte[] hidden = Encoding.UTF8.GetBytes(password);
        // Pads with zeros to a multiple of 16, never less than 16: 5 bytes become 16, and 17
        // become 32.
        Array.Resize(ref hidden, Math.Max(16, (hidden.Length + 15) / 16 * 16));
        byte[] last = packet.Authenticator;
        using (MD5 md5 = MD5.Create())
            for (int i = 0; i < hidden.Length; i += 16)
            {
                // Each block is XORed with MD5 of the secret plus the previous value, which is the
                // authenticator for the first block and the preceding hidden block after that.
                byte[] b = md5.ComputeHash(secret.Concat(last).ToArray());
                for (int j = 0; j < 16; j++)
                    hidden[i + j] ^= b[j];
                last = hidden.Skip(i).Take(16).ToArray();
            }
        Evolynx.RADIUS.Common.Attribute attrib = Evolynx.RADIUS.Common.Dictionary.GetAttrib((int)AttributeCodes.UserPassword);
        attrib.Value = hidden;
        return attrib;
    }

    static void LoadSettings()
    {
        // A missing connection-string entry throws here, outside Main's try, so the program ends
        // before reading any command.
        using (SqlConnection connection = new SqlConnection(ConfigurationManager.ConnectionStrings["MelretroRADIUS"].ConnectionString))
        using (SqlCommand command = new SqlCommand("SELECT TOP 1 * FROM Settings", connection))
        {
            connection.Open();
            using (SqlDataReader r = command.ExecuteReader())
            {
                // With an empty Settings table, every field keeps its default.
                if (!r.Read())
                    return;
                Settings s = Settings.Instance;
                // One column turns on all four logging flags but not Detailed.
                s.Radius.PacketLog = (bool)r["Packet_Log"] ? PacketLogFlags.Authentication | PacketLogFlags.AccountingStart | PacketLogFlags.AccountingStop | PacketLogFlags.Interim : 0;
                s.Radius.BySeconds = (bool)r["By_Seconds"];
                // Business sends this interval and sweeps stale sessions only when it is at least
                // 60.
                s.Radius.Acct_Interim_Interval = (int)r["Acct_Interim_Interval"];
                s.Radius.EnableCustomAttributes = (bool)r["Load_Custom_Attributes"];
                s.Radius.Enable_Disconnect_Message = (bool)r["Enable_Disconnect_Message"];
                s.VoIP.Check_Password = (bool)r["VoIP_Check_Password"];
                s.VoIP.Call_Type = Convert.ToString(r["VoIP_Call_Type"]);
                s.VoIP.Call_Origin = Convert.ToString(r["VoIP_Call_Origin"]);
                s.VoIP.Disconnect_Causes_Charged = Convert.ToString(r["VoIP_Disconnect_Causes_Charged"]);
                // The stored integer maps onto TraceLevel (0 Off through 4 Verbose), which drives
                // Business's TraceInfo and TraceVerbose checks.
                s.Log.LogMode.Level = (TraceLevel)(int)r["Log_Mode"];
                // An empty value leaves NotifyByEmail's SmtpClient on its default host.
                s.Network.SMTP_Server = Convert.ToString(r["SMTP_Server"]);
                // A negative value here or in Credit_Lessthan turns off that kind of notification.
                s.Notifications.Days_Befor = (int)r["Notif_Days_Befor"];
                s.Notifications.Credit_Lessthan = (decimal)r["Notif_Credit_Lessthan"];
            }
        }
    }
}
