/*
 * Holds one session's accounting data as a mutable value type, whose constructor sets the identity
 * and start fields and gives every other field an empty or zero default.
 */
using System;
using System.Data.SqlClient;

namespace BusLayer
{
    /// <summary>
    /// As a struct, each assignment or pass by value copies it, so setting a field on a copy leaves
    /// the original unchanged.
    /// </summary>
    public struct AccountingInfo
    {
        public AccountingInfo(string loginId, string nasIP, string nasPort, string ip, string acctSessID, DateTime startTime)
        {
            this.LoginID = loginId;
            this.NasIP = nasIP;
            this.NasPort = nasPort;
            // Concatenating with an empty string turns a null ip into "", so IP is never null
            // after construction, while the other string arguments are stored as given.
            this.IP = ip + string.Empty;
            this.AcctSessionId = acctSessID;
            this.StartTime = startTime;

            // A struct constructor must assign every field before returning, hence these explicit
            // defaults.
            this.CustomerID = 0;
            this.TotalTime = 0;
            this.InOctets = 0;
            this.OutOctets = 0;
            this.TerminationCause = 0;
            this.IsVoIP = false;
            this.BySeconds = false;
            this.DialedNumber = string.Empty;
            this.ServiceID = 0;
            this.Bandwidth = 0;
            this.KByteFee = 0;
            this.Seconds1 = 0;
            this.Seconds2 = 0;
            this.MinuteFee1 = 0;
            this.MinuteFee2 = 0;
            this.EnableSurcharges = false;
            this.CallingStationID = string.Empty;
        }

        public int CustomerID;
        public string LoginID;
        public string NasIP;
        public string NasPort;
        public string IP;
        public string AcctSessionId;
        public DateTime StartTime;
        public uint TotalTime;
        public ulong InOctets;
        public ulong OutOctets;
        public uint TerminationCause;

        public bool IsVoIP;
        public bool BySeconds;

        public string DialedNumber;
        public int ServiceID;
        public int Bandwidth;
        public decimal KByteFee;

        public int Seconds1;
        public int Seconds2;
        public decimal MinuteFee1;
        public decimal MinuteFee2;
        public bool EnableSurcharges;

        public string CallingStationID;
    }
}
