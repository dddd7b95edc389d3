// Stand-in for the RADIUS server's library Evolynx.RADIUS.Common (which can't be had): only the members
// that the business layer (BusLayer), its repository and the example call, written from those callers.
// A packet holds the attributes it came with (Attributes) and those the server sends (ReplyAttributes).
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using Evolynx.RADIUS.Common.Enums;

namespace Evolynx.RADIUS.Common
{
    public interface IBusiness
    {
        int Authenticate(RadiusPacket Packet);
        void AccountingStart(RadiusPacket Packet);
        void AccountingStop(RadiusPacket Packet);
        void AccountingOther(RadiusPacket Packet);
        ClientCollection LoadClients();
        void NotifyByEmail(object State);
        void ScheduledMaintenance(object State);
        void OnForwardRequest(RadiusPacket Packet, string TargetIP);
        void OnForwardAccounting(RadiusPacket Packet, string TargetIP);
        void OnForwardToNAS(RadiusPacket Packet, string TargetIP);
        void TruncateErrorLog();
        long WriteError(string Message, long ErrorID);
    }

    public class Attribute
    {
        public byte Code { get; set; }
        public string Name { get; set; }
        public AttributeType Type { get; set; }
        public int VendorID { get; set; }
        public byte VendorType { get; set; }
        public byte[] Value { get; set; }

        public Attribute(byte code, string name, AttributeType type)
        {
            Code = code;
            Name = name;
            Type = type;
        }

        public void SetValue(string value)
        {
            switch (Type)
            {
                case AttributeType.Integer:
                    Value = ByteUtils.uInt2Byte(uint.Parse(value));
                    break;
                case AttributeType.IPAddress:
                    IPAddress ip = IPAddress.Parse(value);
                    if (ip.AddressFamily != AddressFamily.InterNetwork)
                        throw new FormatException("not an IPv4 address: " + value);
                    Value = ip.GetAddressBytes();
                    break;
                default:
                    Value = Encoding.UTF8.GetBytes(value);
                    break;
            }
        }

        public override string ToString()
        {
            switch (Type)
            {
                case AttributeType.Integer: return ByteUtils.Byte2uInt(Value).ToString();
                case AttributeType.IPAddress: return new IPAddress(Value).ToString();
                case AttributeType.Octets: return "0x" + BitConverter.ToString(Value).Replace("-", "");
                default: return Encoding.UTF8.GetString(Value);
            }
        }

        // Type, length and value as they go on the wire; a vendor attribute goes inside Vendor-Specific (26).
        internal byte[] ToBytes()
        {
            byte[] data = Value;
            if (VendorID != 0)
            {
                data = ByteUtils.uInt2Byte((uint)VendorID).Concat(new byte[] { VendorType, (byte)(Value.Length + 2) }).Concat(Value).ToArray();
            }
            return new byte[] { Code, (byte)(data.Length + 2) }.Concat(data).ToArray();
        }
    }

    // The standard attributes of RFC 2865, 2866 and 2869. A name it does not know is kept as given, as a
    // string attribute without a number (it has no wire form).
    public static class Dictionary
    {
        private static readonly object[][] entries =
        {
            new object[] { 1, "User-Name", AttributeType.String }, new object[] { 2, "User-Password", AttributeType.Octets },
            new object[] { 3, "CHAP-Password", AttributeType.Octets }, new object[] { 4, "NAS-IP-Address", AttributeType.IPAddress },
            new object[] { 5, "NAS-Port", AttributeType.Integer }, new object[] { 6, "Service-Type", AttributeType.Integer },
            new object[] { 7, "Framed-Protocol", AttributeType.Integer }, new object[] { 8, "Framed-IP-Address", AttributeType.IPAddress },
            new object[] { 9, "Framed-IP-Netmask", AttributeType.IPAddress }, new object[] { 10, "Framed-Routing", AttributeType.Integer },
            new object[] { 11, "Filter-Id", AttributeType.String }, new object[] { 12, "Framed-MTU", AttributeType.Integer },
            new object[] { 13, "Framed-Compression", AttributeType.Integer }, new object[] { 14, "Login-IP-Host", AttributeType.IPAddress },
            new object[] { 15, "Login-Service", AttributeType.Integer }, new object[] { 16, "Login-TCP-Port", AttributeType.Integer },
            new object[] { 18, "Reply-Message", AttributeType.String }, new object[] { 19, "Callback-Number", AttributeType.String },
            new object[] { 20, "Callback-Id", AttributeType.String }, new object[] { 22, "Framed-Route", AttributeType.String },
            new object[] { 23, "Framed-IPX-Network", AttributeType.Integer }, new object[] { 24, "State", AttributeType.Octets },
            new object[] { 25, "Class", AttributeType.Octets }, new object[] { 26, "Vendor-Specific", AttributeType.Octets },
            new object[] { 27, "Session-Timeout", AttributeType.Integer }, new object[] { 28, "Idle-Timeout", AttributeType.Integer },
            new object[] { 29, "Termination-Action", AttributeType.Integer }, new object[] { 30, "Called-Station-Id", AttributeType.String },
            new object[] { 31, "Calling-Station-Id", AttributeType.String }, new object[] { 32, "NAS-Identifier", AttributeType.String },
            new object[] { 33, "Proxy-State", AttributeType.Octets }, new object[] { 34, "Login-LAT-Service", AttributeType.String },
            new object[] { 35, "Login-LAT-Node", AttributeType.String }, new object[] { 36, "Login-LAT-Group", AttributeType.Octets },
            new object[] { 37, "Framed-AppleTalk-Link", AttributeType.Integer }, new object[] { 38, "Framed-AppleTalk-Network", AttributeType.Integer },
            new object[] { 39, "Framed-AppleTalk-Zone", AttributeType.String }, new object[] { 40, "Acct-Status-Type", AttributeType.Integer },
            new object[] { 41, "Acct-Delay-Time", AttributeType.Integer }, new object[] { 42, "Acct-Input-Octets", AttributeType.Integer },
            new object[] { 43, "Acct-Output-Octets", AttributeType.Integer }, new object[] { 44, "Acct-Session-Id", AttributeType.String },
            new object[] { 45, "Acct-Authentic", AttributeType.Integer }, new object[] { 46, "Acct-Session-Time", AttributeType.Integer },
            new object[] { 47, "Acct-Input-Packets", AttributeType.Integer }, new object[] { 48, "Acct-Output-Packets", AttributeType.Integer },
            new object[] { 49, "Acct-Terminate-Cause", AttributeType.Integer }, new object[] { 50, "Acct-Multi-Session-Id", AttributeType.String },
            new object[] { 51, "Acct-Link-Count", AttributeType.Integer }, new object[] { 52, "Acct-Input-Gigawords", AttributeType.Integer },
            new object[] { 53, "Acct-Output-Gigawords", AttributeType.Integer }, new object[] { 55, "Event-Timestamp", AttributeType.Integer },
            new object[] { 60, "CHAP-Challenge", AttributeType.Octets }, new object[] { 61, "NAS-Port-Type", AttributeType.Integer },
            new object[] { 62, "Port-Limit", AttributeType.Integer }, new object[] { 63, "Login-LAT-Port", AttributeType.String },
            new object[] { 79, "EAP-Message", AttributeType.Octets }, new object[] { 80, "Message-Authenticator", AttributeType.Octets },
            new object[] { 85, "Acct-Interim-Interval", AttributeType.Integer }, new object[] { 87, "NAS-Port-Id", AttributeType.String }
        };

        public static Attribute GetAttrib(int code)
        {
            object[] e = entries.FirstOrDefault(x => (int)x[0] == code);
            return e == null ? null : new Attribute((byte)code, (string)e[1], (AttributeType)e[2]);
        }

        public static Attribute GetAttrib(string name)
        {
            object[] e = entries.FirstOrDefault(x => string.Equals((string)x[1], name, StringComparison.OrdinalIgnoreCase));
            return e == null ? new Attribute(0, name, AttributeType.String) : new Attribute(Convert.ToByte(e[0]), (string)e[1], (AttributeType)e[2]);
        }
    }

    public class RadiusPacket
    {
        public PacketType Code { get; private set; }
        public byte Identifier { get; private set; }
        public byte[] Authenticator { get; private set; }
        public ClientInfo Client { get; set; }
        public bool IsVoIP { get; set; }
        public int H323VendorID { get; set; }
        public List<Attribute> Attributes = new List<Attribute>();
        public List<Attribute> ReplyAttributes = new List<Attribute>();

        public RadiusPacket(PacketType code, byte identifier, byte[] authenticator)
        {
            Code = code;
            Identifier = identifier;
            Authenticator = authenticator;
        }

        // the length of the packet as received: header and the attributes that have a number
        public int Length
        {
            get { return 20 + Attributes.Where(a => a.Code != 0).Sum(a => a.ToBytes().Length); }
        }

        private Attribute Find(string name, int vendorID)
        {
            return Attributes.FirstOrDefault(a => string.Equals(a.Name, name, StringComparison.OrdinalIgnoreCase) && (vendorID < 0 || a.VendorID == vendorID));
        }

        public string GetUserName()
        {
            return GetAttribStringValue(AttributeCodes.UserName);
        }

        public byte[] GetAttribValue(string name)
        {
            Attribute a = Find(name, -1);
            return a == null ? null : a.Value;
        }

        // null when the packet has no such attribute
        public string GetAttribStringValue(string name, int vendorID = -1)
        {
            Attribute a = Find(name, vendorID);
            return a == null ? null : a.ToString();
        }

        public string GetAttribStringValue(AttributeCodes code)
        {
            return GetAttribStringValue(Dictionary.GetAttrib((int)code).Name);
        }

        // 0 when the packet has no such attribute
        public uint GetAttribIntegerValue(AttributeCodes code)
        {
            Attribute a = Find(Dictionary.GetAttrib((int)code).Name, -1);
            return a == null ? 0 : ByteUtils.Byte2uInt(a.Value);
        }

        // Replace drops the reply attributes of the same name (and vendor type) first.
        public void SetAttrib(Attribute attrib, bool replace)
        {
            if (replace)
                ReplyAttributes.RemoveAll(a => a.Name == attrib.Name && a.VendorID == attrib.VendorID && a.VendorType == attrib.VendorType);
            ReplyAttributes.Add(attrib);
        }

        public void SetAttrib(string name, object value, bool replace)
        {
            Attribute attrib = Dictionary.GetAttrib(name);
            attrib.SetValue(Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture));
            SetAttrib(attrib, replace);
        }

        public void SetAttrib(AttributeCodes code, object value, bool replace)
        {
            SetAttrib(Dictionary.GetAttrib((int)code).Name, value, replace);
        }

        public void SetAttrib(int vendorID, int vendorType, string value, bool replace)
        {
            Attribute attrib = new Attribute(26, "Vendor-Specific", AttributeType.String);
            attrib.VendorID = vendorID;
            attrib.VendorType = (byte)vendorType;
            attrib.SetValue(value);
            SetAttrib(attrib, replace);
        }

        // Sends the packet with its reply attributes in RADIUS's wire format. A Disconnect-Request carries the
        // request authenticator of RFC 5176, made with the client's secret.
        public void SendPacket(Socket socket, EndPoint target)
        {
            MemoryStream body = new MemoryStream();
            foreach (Attribute a in ReplyAttributes.Where(x => x.Code != 0))
            {
                byte[] b = a.ToBytes();
                body.Write(b, 0, b.Length);
            }
            int length = 20 + (int)body.Length;
            byte[] packet = new byte[] { (byte)Code, Identifier, (byte)(length >> 8), (byte)length }.Concat(Authenticator).Concat(body.ToArray()).ToArray();
            if (Code == PacketType.DisconnectRequest)
            {
                Array.Clear(packet, 4, 16);
                byte[] secret = Encoding.ASCII.GetBytes(Client.Secret ?? string.Empty);
                using (MD5 md5 = MD5.Create())
                    Array.Copy(md5.ComputeHash(packet.Concat(secret).ToArray()), 0, packet, 4, 16);
            }
            socket.SendTo(packet, target);
        }
    }

    public class ClientInfo
    {
        public string IP { get; set; }
        public string Secret { get; set; }
        public string Name { get; set; }
        // the NAS's port for Disconnect-Request; 0: the NAS takes none
        public int IncomingPort { get; set; }
    }

    public class ClientCollection : List<ClientInfo>
    {
        // a client with no port when the address is unknown
        public ClientInfo GetClient(string ip)
        {
            return this.FirstOrDefault(c => c.IP == ip) ?? new ClientInfo { IP = ip };
        }
    }

    public class Security
    {
        // PAP (RFC 2865 5.2) and CHAP (RFC 1994) with the client's secret; 1 when the password matches.
        public int CheckPassword(RadiusPacket packet, string loginID, string password, EAPTypes eapType)
        {
            byte[] pw = Encoding.UTF8.GetBytes(password ?? string.Empty);
            using (MD5 md5 = MD5.Create())
            {
                byte[] chap = packet.GetAttribValue("CHAP-Password");
                if (chap != null && chap.Length == 17)
                {
                    byte[] challenge = packet.GetAttribValue("CHAP-Challenge") ?? packet.Authenticator;
                    byte[] expected = md5.ComputeHash(new[] { chap[0] }.Concat(pw).Concat(challenge).ToArray());
                    return expected.SequenceEqual(chap.Skip(1)) ? 1 : 0;
                }
                byte[] hidden = packet.GetAttribValue("User-Password");
                if (hidden == null || hidden.Length == 0 || hidden.Length % 16 != 0 || packet.Client == null)
                    return 0;
                byte[] secret = Encoding.ASCII.GetBytes(packet.Client.Secret ?? string.Empty);
                byte[] plain = new byte[hidden.Length];
                byte[] last = packet.Authenticator;
                for (int i = 0; i < hidden.Length; i += 16)
                {
                    byte[] b = md5.ComputeHash(secret.Concat(last).ToArray());
                    for (int j = 0; j < 16; j++)
                        plain[i + j] = (byte)(hidden[i + j] ^ b[j]);
                    last = hidden.Skip(i).Take(16).ToArray();
                }
                return plain.Reverse().SkipWhile(x => x == 0).Reverse().SequenceEqual(pw) ? 1 : 0;
            }
        }
    }

    public class Settings
    {
        public static Settings Instance = new Settings();

        // Licence gate of the business layer (0 rejects everything, bit 1 enables accounting): stays 0 here.
        public int BusLayerCode;
        public RadiusSection Radius = new RadiusSection();
        public VoIPSection VoIP = new VoIPSection();
        public LogSection Log = new LogSection();
        public NetworkSection Network = new NetworkSection();
        public NotificationSection Notifications = new NotificationSection();
        public EventLogWriter RadiusLog = new EventLogWriter();
        public ClientCollection Clients = new ClientCollection();

        public class RadiusSection
        {
            public PacketLogFlags PacketLog;
            public bool BySeconds;
            public int Acct_Interim_Interval;
            public bool EnableCustomAttributes;
            public bool Enable_Disconnect_Message;
            public string UserNameAttribute = "User-Name";
        }

        public class VoIPSection
        {
            public bool Check_Password;
            public string Call_Type = string.Empty;
            public string Call_Origin = string.Empty;
            public string Disconnect_Causes_Charged = string.Empty;
        }

        public class LogSection
        {
            public TraceSwitch LogMode = new TraceSwitch("LogMode", "RADIUS server log level");
        }

        public class NetworkSection
        {
            public string SMTP_Server = string.Empty;
        }

        // a negative value turns that notification off
        public class NotificationSection
        {
            public decimal Credit_Lessthan = -1;
            public int Days_Befor = -1;
        }

        // The server's event log: written to standard error here.
        public class EventLogWriter
        {
            public void WriteEntry(string message, EventLogEntryType type)
            {
                Console.Error.WriteLine(type + ": " + message);
            }
        }
    }

    public static class Utilities
    {
        public static void WriteTraceLogError(string message)
        {
            Trace.WriteLineIf(Settings.Instance.Log.LogMode.TraceError, DateTime.Now + ": " + message);
        }

        public static string GetAllErrorMessages(Exception ex)
        {
            StringBuilder sb = new StringBuilder();
            for (; ex != null; ex = ex.InnerException)
                sb.Append(Environment.NewLine).Append(ex.Message);
            return sb.ToString();
        }
    }

    public static class ByteUtils
    {
        // big-endian, as RADIUS sends integers; 0 for no value
        public static uint Byte2uInt(byte[] value)
        {
            uint n = 0;
            if (value != null)
                foreach (byte b in value)
                    n = (n << 8) | b;
            return n;
        }

        public static byte[] uInt2Byte(uint value)
        {
            return new[] { (byte)(value >> 24), (byte)(value >> 16), (byte)(value >> 8), (byte)value };
        }
    }

    public static class CommonHelpers
    {
        // No decoder: the business layer's hidden strings stay as they are written.
        public static string DecodeBase64(string value)
        {
            return value;
        }
    }
}
