/*
 * Carries out the RADIUS server's business decisions. Authenticate returns 1 to accept a request
 * and otherwise rejects it, adding reply attributes as it goes; the accounting handlers record
 * session starts, interim updates and stops, and charge balances. ScheduledMaintenance and
 * NotifyByEmail run the periodic sweeps and the mailing. All storage goes through one
 * RadiusRepository, and all switches come from the shared Settings singleton: a BusLayerCode of 0
 * turns Authenticate off, and bit 1 turns on the accounting and forward hooks. Authenticate,
 * AccountingOther and ScheduledMaintenance use CalculateSessionTimeout to turn a balance and two
 * time-of-day fees into allowed seconds, and SendDisconnectMessage cuts off sessions that run past
 * that time or past the account's end date.
 */
namespace BusLayer
{
    using Evolynx.RADIUS.Common;
    using Evolynx.RADIUS.Common.Enums;
    using System;
    using System.Collections.Generic;
    using System.Collections.Specialized;
    using System.Diagnostics;
    using System.Net;
    using System.Net.Mail;
    using System.Net.Sockets;
    using System.Threading;
    using System.Xml;

    public class Business : IBusiness
    {
        private const string C_h323_call_origin = "h323-call-origin";
        private const string C_h323_call_type = "h323-call-type";
        private const string C_h323_conf_id = "h323-conf-id";
        /// <summary>
        /// Shared by every Business instance and raised with Interlocked in SendDisconnectMessage,
        /// so concurrent disconnects still get distinct counter values.
        /// </summary>
        private static int packetIdentifier;
        private RadiusDb.RadiusRepository repository = new RadiusDb.RadiusRepository();

        /// <summary>
        /// Returns 1 to accept, 0 to reject (usually with a reply message set on the packet), or
        /// whatever non-1 value the password check gives. The checks run in a fixed order and the
        /// first failure ends the method, so a disabled account is reported before an expired one.
        /// </summary>
        public int Authenticate(RadiusPacket Packet)
        {
            string errorMessage;
            if (Evolynx.RADIUS.Common.Settings.Instance.BusLayerCode == 0)
            {
                return 0;
            }
            // Logging comes before any check, so rejected requests are logged too.
            if ((Evolynx.RADIUS.Common.Settings.Instance.Radius.PacketLog & PacketLogFlags.Authentication) == PacketLogFlags.Authentication)
            {
                this.LogPacket(Packet, string.Empty);
            }
            // This first LoginInfo only carries the lookup keys; GetLoginInfo's result replaces it
            // entirely.
            LoginInfo userInfo = new LoginInfo();
            userInfo.LoginID = Packet.GetUserName();
            userInfo.DialedNumber = Packet.GetAttribStringValue(CommonHelpers.DecodeBase64("Q2FsbGVkLVN0YXRpb24tSWQ="), -1);
            userInfo = this.repository.GetLoginInfo(userInfo.LoginID, userInfo.DialedNumber);
            Packet.IsVoIP = userInfo.IsVoIP;
            // A returned LoginID that differs from the packet's user name, with case counting, is
            // treated as an unknown user.
            if (userInfo.LoginID != Packet.GetUserName())
            {
                Packet.SetAttrib(AttributeCodes.ReplyMessage, CommonHelpers.DecodeBase64("SQBuAHYAYQBsAGkAZAAgAFUAcwBlAHIA"), true);
                return 0;
            }
            if (userInfo.ServiceID == 0)
            {
                Packet.SetAttrib(CommonHelpers.DecodeBase64("UgBlAHAAbAB5AC0ATQBlAHMAcwBhAGcAZQA="), CommonHelpers.DecodeBase64(""), true);
                return 0;
            }
            // VoIP requests skip the password check unless Check_Password is on; every other
            // request is always checked.
            if (!Packet.IsVoIP || Evolynx.RADIUS.Common.Settings.Instance.VoIP.Check_Password)
            {
                // Going through the string form lets EAPType's value be parsed onto the EAPTypes
                // enum.
                int passwordResult = new Security().CheckPassword(Packet, userInfo.LoginID, userInfo.Password, (EAPTypes) Enum.Parse(typeof(EAPTypes), userInfo.EAPType.ToString()));
                // A result other than 1 is passed back unchanged, and no reply message is added
                // here.
                if (passwordResult != 1)
                {
                    return passwordResult;
                }
            }
            if (userInfo.Disable)
            {
                Packet.SetAttrib(CommonHelpers.DecodeBase64("UgBlAHAAbAB5AC0ATQBlAHMAcwBhAGcAZQA="), CommonHelpers.DecodeBase64("QQBjAGMAbwB1AG4AdAAgAEQAaQBzAGEAYgBsAGUAZAA="), true);
                return 0;
            }
            // The account is still valid at the exact EndDate instant; only a later time rejects
            // it.
            if (DateTime.Now > userInfo.EndDate)
            {
                Packet.SetAttrib(CommonHelpers.DecodeBase64("UgBlAHAAbAB5AC0ATQBlAHMAcwBhAGcAZQA="), CommonHelpers.DecodeBase64("QQBjAGMAbwB1AG4AdAAgAEUAeABwAGkAcgBlAGQA"), true);
                return 0;
            }
            if (userInfo.ServiceDisable)
            {
                Packet.SetAttrib(CommonHelpers.DecodeBase64("UgBlAHAAbAB5AC0ATQBlAHMAcwBhAGcAZQA="), CommonHelpers.DecodeBase64("UwBlAHIAdgBpAGMAZQAgAGkAcwAgAEQAaQBzAGEAYgBsAGUAZAA="), true);
                return 0;
            }
            // Requests with Service-Type 8 skip the connection limit. A MaxConn of 0 rejects every
            // other request, since Connections is then never below it.
            if ((Packet.GetAttribIntegerValue(AttributeCodes.ServiceType) != 8) && (userInfo.Connections >= userInfo.MaxConn))
            {
                Packet.SetAttrib(CommonHelpers.DecodeBase64("UgBlAHAAbAB5AC0ATQBlAHMAcwBhAGcAZQA="), CommonHelpers.DecodeBase64("RQB4AGMAZQBlAGQAaQBuAGcAIABDAG8AbgBjAHUAcgByAGUAbgB0ACAAQwBvAG4AbgBlAGMAdABpAG8AbgBzAA=="), true);
                return 0;
            }
            TimeSpan timeOfDay = DateTime.Now.TimeOfDay;
            TimeSpan startTime = DateTime.Parse(userInfo.StartTime).TimeOfDay;
            TimeSpan endTime = DateTime.Parse(userInfo.EndTime).TimeOfDay;
            // Period 1 holds only when StartTime <= now <= EndTime, both ends included. Example:
            // window 08:00–20:00 at 21:00 gives period 2. A window that wraps midnight, such as
            // 22:00–06:00, never gives period 1, because no time is both after 22:00 and before
            // 06:00.
            byte period = 2;
            if (TimeSpan.Compare(startTime, timeOfDay) <= 0)
            {
                if (TimeSpan.Compare(timeOfDay, endTime) <= 0)
                {
                    period = 1;
                }
            }
            switch (period)
            {
                case 1:
                    // A negative fee marks the current period as closed to this service.
                    if (userInfo.MinuteFee < 0M)
                    {
                        Packet.SetAttrib(CommonHelpers.DecodeBase64("UgBlAHAAbAB5AC0ATQBlAHMAcwBhAGcAZQA="), CommonHelpers.DecodeBase64("UwBlAHIAdgBpAGMAZQAgAG4AbwB0ACAAYQBsAGwAbwB3AGUAZAAgAGkAbgAgAHQAaABpAHMAIABQAGUAcgBpAG8AZAAuAA=="), true);
                        return 0;
                    }
                    break;

                case 2:
                    if (userInfo.MinuteFee2 < 0M)
                    {
                        Packet.SetAttrib(CommonHelpers.DecodeBase64("UgBlAHAAbAB5AC0ATQBlAHMAcwBhAGcAZQA="), CommonHelpers.DecodeBase64("UwBlAHIAdgBpAGMAZQAgAG4AbwB0ACAAYQBsAGwAbwB3AGUAZAAgAGkAbgAgAHQAaABpAHMAIABQAGUAcgBpAG8AZAAuAA=="), true);
                        return 0;
                    }
                    break;
            }
            decimal surcharge = 0M;
            if (userInfo.EnableSurcharges)
            {
                // Matching surcharges may raise both per-minute fees and add a one-off charge in
                // surcharge; both feed the credit check and the timeout below.
                this.ApplySurcharges(Packet, ref userInfo.ServiceID, ref userInfo.MinuteFee, ref userInfo.MinuteFee2, ref surcharge);
            }
            // Prepaid accounts must cover the minimum charge for the current period. Example:
            // MinuteFee 2, MinTime 3, KByteFee 0.5, surcharge 1, BySeconds off gives 2*3+0.5+1 =
            // 7.5. With BySeconds on, MinTime counts seconds, so MinTime 180 gives 2/60*180 = 6
            // before the other terms.
            if (userInfo.BillingModel == 1)
            {
                decimal minimumCharge;
                decimal divisor = 1M;
                if (Evolynx.RADIUS.Common.Settings.Instance.Radius.BySeconds)
                {
                    divisor = 60M;
                }
                switch (period)
                {
                    case 1:
                        minimumCharge = (((userInfo.MinuteFee / divisor) * userInfo.MinTime) + userInfo.KByteFee) + surcharge;
                        break;

                    case 2:
                        minimumCharge = (((userInfo.MinuteFee2 / divisor) * userInfo.MinTime2) + userInfo.KByteFee) + surcharge;
                        break;

                    default:
                        minimumCharge = 0M;
                        break;
                }
                // Service-Type 8 requests are also exempt from the credit check.
                if ((userInfo.Balance < minimumCharge) && (Packet.GetAttribIntegerValue(AttributeCodes.ServiceType) != 8))
                {
                    Packet.SetAttrib(CommonHelpers.DecodeBase64("UgBlAHAAbAB5AC0ATQBlAHMAcwBhAGcAZQA="), CommonHelpers.DecodeBase64("SQBuAHMAdQBmAGYAaQBjAGkAZQBuAHQAIABDAHIAZQBkAGkAdAA="), true);
                    return 0;
                }
            }
            // The one-off surcharge is taken from the balance the timeout is based on, never below
            // zero.
            decimal balance = userInfo.Balance - surcharge;
            if (balance < 0M)
            {
                balance = 0M;
            }
            // A timeout is sent only when the account is prepaid or a period is closed, and at
            // least one fee is nonzero. Example: BillingModel 0 with both fees at 1 gets no
            // timeout.
            if ((((userInfo.BillingModel == 1) || (userInfo.MinuteFee < 0M)) || (userInfo.MinuteFee2 < 0M)) && ((userInfo.MinuteFee != 0M) || (userInfo.MinuteFee2 != 0M)))
            {
                // CalculateSessionTimeout takes balance by ref and reduces it for every period it
                // fully pays for, so the credit-amount reply below reports what is left after
                // those periods.
                Packet.SetAttrib(CommonHelpers.DecodeBase64("UwBlAHMAcwBpAG8AbgAtAFQAaQBtAGUAbwB1AHQA"), this.CalculateSessionTimeout(ref balance, ref timeOfDay, startTime, endTime, userInfo.MinuteFee, userInfo.MinuteFee2), true);
            }
            // Intervals below 60 are treated as off, and no interim attribute is sent.
            if (Evolynx.RADIUS.Common.Settings.Instance.Radius.Acct_Interim_Interval >= 60)
            {
                Packet.SetAttrib(CommonHelpers.DecodeBase64("QQBjAGMAdAAtAEkAbgB0AGUAcgBpAG0ALQBJAG4AdABlAHIAdgBhAGwA"), Evolynx.RADIUS.Common.Settings.Instance.Radius.Acct_Interim_Interval, true);
            }
            // For prepaid VoIP through an H.323 vendor, vendor attribute 101 carries the balance
            // when the request has no value for the encoded attribute. Otherwise attribute 102
            // carries balance/MinuteFee*60; for example, balance 10 and MinuteFee 2 give 300.
            // Attribute 102 is skipped when MinuteFee is 0, which also avoids a division by zero.
            if ((Packet.IsVoIP && (Packet.H323VendorID != 0)) && (userInfo.BillingModel == 1))
            {
                string creditAmount = Packet.GetAttribStringValue(CommonHelpers.DecodeBase64("aAAzADIAMwAtAGMAcgBlAGQAaQB0AC0AYQBtAG8AdQBuAHQA"));
                if (creditAmount == string.Empty)
                {
                    Packet.SetAttrib(Packet.H323VendorID, 0x65, CommonHelpers.DecodeBase64("aAAzADIAMwAtAGMAcgBlAGQAaQB0AC0AYQBtAG8AdQBuAHQAPQA=") + balance.ToString(CommonHelpers.DecodeBase64("IwAjACMAIwAuADAAMAA=")), true);
                }
                else if (userInfo.MinuteFee > 0M)
                {
                    Packet.SetAttrib(Packet.H323VendorID, 0x66, CommonHelpers.DecodeBase64("aAAzADIAMwAtAGMAcgBlAGQAaQB0AC0AdABpAG0AZQA9AA==") + ((balance / userInfo.MinuteFee) * 60M).ToString(CommonHelpers.DecodeBase64("IwAjACMAIwA=")), true);
                }
            }
            // A stored address is handed to the NAS as Framed-IP-Address.
            if (userInfo.IP != string.Empty)
            {
                Evolynx.RADIUS.Common.Attribute attrib = Evolynx.RADIUS.Common.Dictionary.GetAttrib((int) AttributeCodes.FramedIpAddress);
                attrib.SetValue(userInfo.IP);
                Packet.SetAttrib(attrib, true);
            }
            if (Evolynx.RADIUS.Common.Settings.Instance.Radius.EnableCustomAttributes)
            {
                // Each custom attribute is added only if the dictionary knows its name and its
                // condition holds for this packet.
                HybridDictionary dictionary = this.repository.LoadCustomAttribs(userInfo.ServiceID, userInfo.CustomerID);
                foreach (CustomAttrib customAttrib in dictionary.Values)
                {
                    Evolynx.RADIUS.Common.Attribute attribute = Evolynx.RADIUS.Common.Dictionary.GetAttrib(customAttrib.Name);
                    if (attribute != null)
                    {
                        if (this.EvaluateCondition(Packet, customAttrib.EvalName, customAttrib.EvalType, customAttrib.EvalValue))
                        {
                            // A value that does not convert to the attribute's type is logged to
                            // RadiusLog and skipped, and the remaining custom attributes are still
                            // added.
                            try
                            {
                                attribute.SetValue(customAttrib.Value);
                                Packet.SetAttrib(attribute, false);
                            }
                            catch
                            {
                                errorMessage = string.Format(CommonHelpers.DecodeBase64("DQAKAFUAbgBhAGIAbABlACAAdABvACAAYQBkAGQAIABDAHUAcwB0AG8AbQAgAEEAdAB0AHIAaQBiAHUAdABlADoAIAAoAHsAMAB9ACkAIABwAGwAZQBhAHMAZQAgAGMAaABlAGMAawAgAHYAYQBsAGkAZABpAHQAeQAgAG8AZgAgAHQAaABlACAAdgBhAGwAdQBlACAAZgBvAHIAIAB0AGgAZQAgAHQAeQBwAGUALgANAAoARQB4AHAAZQBjAHQAZQBkACAAdAB5AHAAZQAgAGkAcwAgACgAewAxAH0AKQAsACAAcAByAG8AdgBpAGQAZQBkACAAdgBhAGwAdQBlACAAaQBzACAAKAB7ADIAfQApAC4A"), attribute.Name, (attribute.Type).ToString(), customAttrib.Value);
                                Evolynx.RADIUS.Common.Settings.Instance.RadiusLog.WriteEntry(errorMessage, EventLogEntryType.Error);
                            }
                        }
                    }
                }
            }
            return 1;
        }

        /// <summary>
        /// Handles interim accounting. It switches on the integer value of an attribute named by an
        /// encoded string: value 3 updates the connected-user row and may disconnect the user,
        /// while 7, 8 and any other value do nothing further.
        /// </summary>
        public void AccountingOther(RadiusPacket Packet)
        {
            if ((Evolynx.RADIUS.Common.Settings.Instance.BusLayerCode & 1) == 1)
            {
                if ((Evolynx.RADIUS.Common.Settings.Instance.Radius.PacketLog & PacketLogFlags.Interim) == PacketLogFlags.Interim)
                {
                    this.LogPacket(Packet, "");
                }
                switch (ByteUtils.Byte2uInt(Packet.GetAttribValue(CommonHelpers.DecodeBase64("QQBjAGMAdAAtAFMAdABhAHQAdQBzAC0AVAB5AHAAZQA="))))
                {
                    case 3:
                        {
                            // FillAccountingInfo adds the session time and octet counts before the
                            // row is updated.
                            AccountingInfo info = this.CreateAccountingInfo(Packet);
                            this.FillAccountingInfo(Packet, ref info);
                            this.repository.UpdateConnectedUser(info);
                            if (Evolynx.RADIUS.Common.Settings.Instance.Radius.Enable_Disconnect_Message)
                            {
                                ClientInfo client = Evolynx.RADIUS.Common.Settings.Instance.Clients.GetClient(info.NasIP);
                                // Disconnects need the NAS's incoming port; a client with port 0
                                // is never sent one.
                                if (client.IncomingPort != 0)
                                {
                                    LoginInfo loginInfo = this.repository.GetLoginInfo(Packet.GetAttribStringValue(Evolynx.RADIUS.Common.Settings.Instance.Radius.UserNameAttribute), Packet.GetAttribStringValue(CommonHelpers.DecodeBase64("Q2FsbGVkLVN0YXRpb24tSWQ=")));
                                    ConnectedInfo connectedInfo = new ConnectedInfo();
                                    connectedInfo.AcctSessionId = info.AcctSessionId;
                                    connectedInfo.IP = info.IP;
                                    connectedInfo.LoginID = info.LoginID;
                                    connectedInfo.NasIP = info.NasIP;
                                    connectedInfo.NASPort = info.NasPort;
                                    connectedInfo.StartTime = info.StartTime;
                                    if (loginInfo.EndDate <= DateTime.Now)
                                    {
                                        this.SendDisconnectMessage(connectedInfo, client);
                                    }
                                    else if ((((loginInfo.BillingModel == 1) || (loginInfo.MinuteFee < 0M)) || (loginInfo.MinuteFee2 < 0M)) && ((loginInfo.MinuteFee != 0M) || (loginInfo.MinuteFee2 != 0M)))
                                    {
                                        // The session start is rebuilt from TotalTime seconds, and
                                        // the timeout is measured from that time of day. Example:
                                        // TotalTime 600 against a computed timeout of 500 sends a
                                        // disconnect.
                                        info.StartTime = DateTime.Now.AddSeconds(-info.TotalTime);
                                        TimeSpan sessionStart = info.StartTime.TimeOfDay;
                                        // The balance reduced here is only the local loginInfo
                                        // copy; the stored balance is not changed.
                                        uint sessionTimeout = this.CalculateSessionTimeout(ref loginInfo.Balance, ref sessionStart, DateTime.Parse(loginInfo.StartTime).TimeOfDay, DateTime.Parse(loginInfo.EndTime).TimeOfDay, loginInfo.MinuteFee, loginInfo.MinuteFee2);
                                        if (info.TotalTime > sessionTimeout)
                                        {
                                            this.SendDisconnectMessage(connectedInfo, client);
                                        }
                                    }
                                }
                            }
                            return;
                        }
                    case 7:
                    case 8:
                        return;
                }
            }
        }

        /// <summary>
        /// Records a session start when bit 1 of BusLayerCode is set. Packets without the
        /// configured user-name attribute are only traced, and VoIP packets whose call type or
        /// origin differs from Settings are dropped without a record.
        /// </summary>
        public void AccountingStart(RadiusPacket Packet)
        {
            if ((Evolynx.RADIUS.Common.Settings.Instance.BusLayerCode & 1) == 1)
            {
                if ((Evolynx.RADIUS.Common.Settings.Instance.Radius.PacketLog & PacketLogFlags.AccountingStart) == PacketLogFlags.AccountingStart)
                {
                    this.LogPacket(Packet, "");
                }
                if (Packet.GetAttribValue(Evolynx.RADIUS.Common.Settings.Instance.Radius.UserNameAttribute) == null)
                {
                    Utilities.WriteTraceLogError(CommonHelpers.DecodeBase64("VQBzAGUAcgBJAEQAIABuAG8AdAAgAHAAcgBlAHMAZQBuAHQAIABpAG4AIABwAGEAYwBrAGUAdAAuAA=="));
                    return;
                }
                if (Packet.IsVoIP)
                {
                    // Both sides are lowercased, so the comparison ignores case in the packet and
                    // in the configured value alike.
                    string callType = Packet.GetAttribStringValue(CommonHelpers.DecodeBase64("aAAzADIAMwAtAGMAYQBsAGwALQB0AHkAcABlAA==")).ToLower();
                    string callOrigin = Packet.GetAttribStringValue(CommonHelpers.DecodeBase64("aAAzADIAMwAtAGMAYQBsAGwALQBvAHIAaQBnAGkAbgA=")).ToLower();
                    // A mismatch only writes a trace line when TraceInfo is on, then returns, so
                    // no connected-user row is added.
                    if (callType != (CommonHelpers.DecodeBase64("aAAzADIAMwAtAGMAYQBsAGwALQB0AHkAcABlAD0") + Evolynx.RADIUS.Common.Settings.Instance.VoIP.Call_Type.ToLower()))
                    {
                        Trace.WriteLineIf(Evolynx.RADIUS.Common.Settings.Instance.Log.LogMode.TraceInfo, CommonHelpers.DecodeBase64("DQAKAA==") + DateTime.Now.ToString() + CommonHelpers.DecodeBase64("IAAtAC0APgAgAFYAbwBJAFAAOgAgAFMAdABvAHAAIABQAGEAYwBrAGUAdAAgAHcAYQBzACAAaQBnAG4AbwByAGUAZAAuACAA") + Packet.GetAttribStringValue(CommonHelpers.DecodeBase64("aAAzADIAMwAtAGMAYQBsAGwALQB0AHkAcABlAA==")));
                        return;
                    }
                    if (callOrigin != (CommonHelpers.DecodeBase64("aAAzADIAMwAtAGMAYQBsAGwALQBvAHIAaQBnAGkAbgA9") + Evolynx.RADIUS.Common.Settings.Instance.VoIP.Call_Origin.ToLower()))
                    {
                        Trace.WriteLineIf(Evolynx.RADIUS.Common.Settings.Instance.Log.LogMode.TraceInfo, CommonHelpers.DecodeBase64("DQAKAA==") + DateTime.Now.ToString() + CommonHelpers.DecodeBase64("IAAtAC0APgAgAFYAbwBJAFAAOgAgAFMAdABvAHAAIABQAGEAYwBrAGUAdAAgAHcAYQBzACAAaQBnAG4AbwByAGUAZAAuACAA") + Packet.GetAttribStringValue(CommonHelpers.DecodeBase64("aAAzADIAMwAtAGMAYQBsAGwALQB0AHkAcABlAA==")));
                        return;
                    }
                }
                AccountingInfo info = this.CreateAccountingInfo(Packet);
                this.repository.AddConnectedUser(info);
            }
        }

        /// <summary>
        /// Records a session stop and charges it. The disconnect record is written before the VoIP
        /// filters run, so a filtered VoIP stop still leaves that record but skips ApplyStopRecord
        /// and the charge.
        /// </summary>
        public void AccountingStop(RadiusPacket Packet)
        {
            string disconnectCause;
            bool charged;
            if ((Evolynx.RADIUS.Common.Settings.Instance.BusLayerCode & 1) == 1)
            {
                if ((Evolynx.RADIUS.Common.Settings.Instance.Radius.PacketLog & PacketLogFlags.AccountingStop) == PacketLogFlags.AccountingStop)
                {
                    this.LogPacket(Packet, "");
                }
                if (Packet.GetAttribValue(Evolynx.RADIUS.Common.Settings.Instance.Radius.UserNameAttribute) == null)
                {
                    Utilities.WriteTraceLogError(CommonHelpers.DecodeBase64("VQBzAGUAcgBJAEQAIABuAG8AdAAgAHAAcgBlAHMAZQBuAHQAIABpAG4AIABwAGEAYwBrAGUAdAAuAA=="));
                }
                else
                {
                    AccountingInfo info = this.CreateAccountingInfo(Packet);
                    this.FillAccountingInfo(Packet, ref info);
                    info.CallingStationID = Packet.GetAttribStringValue(CommonHelpers.DecodeBase64("Q2FsbGluZy1TdGF0aW9uLUlk"));
                    info.DialedNumber = Packet.GetAttribStringValue(CommonHelpers.DecodeBase64("Q2FsbGVkLVN0YXRpb24tSWQ="));
                    this.repository.AddDisconnectRecord(info);
                    if (Packet.IsVoIP)
                    {
                        string callType = Packet.GetAttribStringValue(CommonHelpers.DecodeBase64("")).ToLower();
                        string callOrigin = Packet.GetAttribStringValue(CommonHelpers.DecodeBase64("")).ToLower();
                        if (callType != (CommonHelpers.DecodeBase64("") + Evolynx.RADIUS.Common.Settings.Instance.VoIP.Call_Type.ToLower()))
                        {
                            Trace.WriteLineIf(Evolynx.RADIUS.Common.Settings.Instance.Log.LogMode.TraceInfo, CommonHelpers.DecodeBase64("DQAKAA==") + DateTime.Now.ToString() + CommonHelpers.DecodeBase64("IAAtAC0APgAgAFYAbwBJAFAAOgAgAFMAdABvAHAAIABQAGEAYwBrAGUAdAAgAHcAYQBzACAAaQBnAG4AbwByAGUAZAAuACAA") + Packet.GetAttribStringValue(CommonHelpers.DecodeBase64("")));
                            return;
                        }
                        if (callOrigin != (CommonHelpers.DecodeBase64("") + Evolynx.RADIUS.Common.Settings.Instance.VoIP.Call_Origin.ToLower()))
                        {
                            Trace.WriteLineIf(Evolynx.RADIUS.Common.Settings.Instance.Log.LogMode.TraceInfo, CommonHelpers.DecodeBase64("DQAKAA==") + DateTime.Now.ToString() + CommonHelpers.DecodeBase64("IAAtAC0APgAgAFYAbwBJAFAAOgAgAFMAdABvAHAAIABQAGEAYwBrAGUAdAAgAHcAYQBzACAAaQBnAG4AbwByAGUAZAAuACAA") + Packet.GetAttribStringValue(CommonHelpers.DecodeBase64("")));
                            return;
                        }
                        info.IsVoIP = Packet.IsVoIP;
                    }
                    // Disconnect-cause filtering applies only to VoIP packets when the configured
                    // list and the packet's cause are both non-empty. Example: a list of "10, 1F"
                    // is split and trimmed to "10" and "1F", and the packet's cause must equal the
                    // encoded prefix plus one of them exactly, with case counting. Otherwise the
                    // stop is neither applied nor charged.
                    if ((Packet.IsVoIP && (Evolynx.RADIUS.Common.Settings.Instance.VoIP.Disconnect_Causes_Charged != string.Empty)) && ((disconnectCause = Packet.GetAttribStringValue(CommonHelpers.DecodeBase64("aAAzADIAMwAtAGQAaQBzAGMAbwBuAG4AZQBjAHQALQBjAGEAdQBzAGUA"))) != string.Empty))
                    {
                        charged = false;
                        foreach (string chargedCause in Evolynx.RADIUS.Common.Settings.Instance.VoIP.Disconnect_Causes_Charged.Split(new char[] { ',' }))
                        {
                            if (disconnectCause == (CommonHelpers.DecodeBase64("aAAzADIAMwAtAGQAaQBzAGMAbwBuAG4AZQBjAHQALQBjAGEAdQBzAGUAPQA=") + chargedCause.Trim()))
                            {
                                charged = true;
                                break;
                            }
                        }
                        if (!charged)
                        {
                            Trace.WriteLineIf(Evolynx.RADIUS.Common.Settings.Instance.Log.LogMode.TraceInfo, CommonHelpers.DecodeBase64("DQAKAA==") + DateTime.Now.ToString() + CommonHelpers.DecodeBase64("IAAtAC0APgAgAFYAbwBJAFAAOgAgAFMAdABvAHAAIABQAGEAYwBrAGUAdAAgAG4AbwB0ACAAbABvAGcAZwBlAGQALgAgAA==") + disconnectCause);
                            return;
                        }
                    }
                    // The charge below reads the fields of info after this call, which takes it by
                    // ref.
                    this.repository.ApplyStopRecord(ref info);
                    // Nothing is charged for zero session time, for a record without a customer,
                    // or when every fee is zero and surcharges are off.
                    if (info.TotalTime != 0)
                    {
                        if (info.CustomerID != 0)
                        {
                            if ((((info.MinuteFee1 + info.MinuteFee2) + info.KByteFee) > 0M) || info.EnableSurcharges)
                            {
                                decimal surcharge = 0M;
                                if (info.EnableSurcharges)
                                {
                                    this.ApplySurcharges(Packet, ref info.ServiceID, ref info.MinuteFee1, ref info.MinuteFee2, ref surcharge);
                                }
                                decimal divisor = 1M;
                                if (Evolynx.RADIUS.Common.Settings.Instance.Radius.BySeconds)
                                {
                                    divisor = 60M;
                                }
                                // Example: BySeconds on, MinuteFee1 2, Seconds1 90, MinuteFee2 0,
                                // KByteFee 0.01, Bandwidth 500, surcharge 1 gives 1 + 2/60*90 + 0
                                // + 5 = 9. With BySeconds off the divisor is 1, so the seconds
                                // fields are multiplied by the fee as it stands.
                                decimal amount = surcharge + (info.MinuteFee1 / divisor) * info.Seconds1 + (info.MinuteFee2 / divisor) * info.Seconds2 + info.KByteFee * info.Bandwidth;
                                this.repository.DeductBalance(info.CustomerID, amount);
                            }
                        }
                    }
                }
            }
        }

        public ClientCollection LoadClients()
        {
            return this.repository.LoadClients();
        }

        /// <summary>
        /// Sends low-credit mail (kind 1) and expiry reminders (kind 2), each turned off by a
        /// negative setting, using XML templates from the application folder. The addresses mailed
        /// in both rounds are quoted and passed together to MarkEmailsSent at the end, even when
        /// the list is empty.
        /// </summary>
        public void NotifyByEmail(object State)
        {
            SmtpClient client = new SmtpClient();
            MailMessage expirationMessage;
            // With no configured server, the host stays as the parameterless SmtpClient
            // constructor set it.
            if (Evolynx.RADIUS.Common.Settings.Instance.Network.SMTP_Server != string.Empty)
            {
                client.Host = Evolynx.RADIUS.Common.Settings.Instance.Network.SMTP_Server;
            }
            List<string> sentEmails = new List<string>();
            List<string> emails = new List<string>();
            if (Evolynx.RADIUS.Common.Settings.Instance.Notifications.Credit_Lessthan >= 0M)
            {
                emails = this.repository.GetNotificationEmails(1);
                MailMessage lowCreditMessage = this.LoadMessage(CommonHelpers.DecodeBase64("Tm9SZXNwb25zZS1DcmVkaXQubWFpbC54bWw="));
                // A template that fails to load makes the loop run over an empty list, so those
                // addresses get no mail and are not marked.
                foreach (string email in (lowCreditMessage == null) ? new List<string>() : emails)
                {
                    // The same MailMessage is reused, so To is cleared to give each mail a single
                    // recipient.
                    lowCreditMessage.To.Clear();
                    lowCreditMessage.To.Add(email);
                    // An exception from Send leaves the method before MarkEmailsSent, so addresses
                    // already mailed in this run are not marked.
                    client.Send(lowCreditMessage);
                    Trace.WriteLineIf(Evolynx.RADIUS.Common.Settings.Instance.Log.LogMode.TraceVerbose, CommonHelpers.DecodeBase64("RQBtAGEAaQBsACAAUwBlAG4AdAAgAHQAbwAgADoA") + email);
                    sentEmails.Add(CommonHelpers.DecodeBase64("JwA=") + email + CommonHelpers.DecodeBase64("JwA="));
                }
            }
            if (Evolynx.RADIUS.Common.Settings.Instance.Notifications.Days_Befor >= 0)
            {
                emails = this.repository.GetNotificationEmails(2);
                expirationMessage = this.LoadMessage(CommonHelpers.DecodeBase64("UmVtaW5kLUV4cGlyYXRpb24ubWFpbC54bWw="));
                foreach (string email in (expirationMessage == null) ? new List<string>() : emails)
                {
                    expirationMessage.To.Clear();
                    expirationMessage.To.Add(email);
                    client.Send(expirationMessage);
                    Trace.WriteLineIf(Evolynx.RADIUS.Common.Settings.Instance.Log.LogMode.TraceVerbose, CommonHelpers.DecodeBase64("RQBtAGEAaQBsACAAUwBlAG4AdAAgAHQAbwAgADoA") + email);
                    sentEmails.Add(CommonHelpers.DecodeBase64("JwA=") + email + CommonHelpers.DecodeBase64("JwA="));
                }
            }
            this.repository.MarkEmailsSent(sentEmails);
        }

        /// <summary>
        /// The three forward hooks only log the packet with its target, and only when bit 1 of
        /// BusLayerCode and the Detailed log flag are both set.
        /// </summary>
        public void OnForwardAccounting(RadiusPacket Packet, string TargetIP)
        {
            if ((Evolynx.RADIUS.Common.Settings.Instance.BusLayerCode & 1) == 1)
            {
                if ((Evolynx.RADIUS.Common.Settings.Instance.Radius.PacketLog & PacketLogFlags.Detailed) == PacketLogFlags.Detailed)
                {
                    this.LogPacket(Packet, TargetIP);
                }
            }
        }

        public void OnForwardRequest(RadiusPacket Packet, string TargetIP)
        {
            if ((Evolynx.RADIUS.Common.Settings.Instance.BusLayerCode & 1) == 1)
            {
                if ((Evolynx.RADIUS.Common.Settings.Instance.Radius.PacketLog & PacketLogFlags.Detailed) == PacketLogFlags.Detailed)
                {
                    this.LogPacket(Packet, TargetIP);
                }
            }
        }

        public void OnForwardToNAS(RadiusPacket Packet, string TargetIP)
        {
            if ((Evolynx.RADIUS.Common.Settings.Instance.BusLayerCode & 1) == 1)
            {
                if ((Evolynx.RADIUS.Common.Settings.Instance.Radius.PacketLog & PacketLogFlags.Detailed) == PacketLogFlags.Detailed)
                {
                    this.LogPacket(Packet, TargetIP);
                }
            }
        }

        /// <summary>
        /// First closes sessions the repository reports for the interim interval, charging them
        /// without surcharges. Then, when disconnect messages are on, it cuts off expired or
        /// out-of-credit sessions as AccountingOther does. RunMaintenance always runs at the end,
        /// whatever the settings.
        /// </summary>
        public void ScheduledMaintenance(object State)
        {
            if (Evolynx.RADIUS.Common.Settings.Instance.Radius.Acct_Interim_Interval >= 60)
            {
                // This sweep runs only when the interim interval is at least 60, the same
                // threshold Authenticate uses before sending it.
                foreach (AccountingInfo disconnected in this.repository.GetDisconnectedUsers(Evolynx.RADIUS.Common.Settings.Instance.Radius.Acct_Interim_Interval))
                {
                    AccountingInfo info = disconnected;
                    info.BySeconds = Evolynx.RADIUS.Common.Settings.Instance.Radius.BySeconds;
                    this.repository.AddDisconnectRecord(info);
                    this.repository.ApplyStopRecord(ref info);
                    if (((info.MinuteFee1 + info.MinuteFee2) + info.KByteFee) > 0M)
                    {
                        // The same formula as AccountingStop, minus the surcharge term.
                        decimal divisor = info.BySeconds ? 60M : 1M;
                        decimal amount = (((info.MinuteFee1 / divisor) * info.Seconds1) + ((info.MinuteFee2 / divisor) * info.Seconds2)) + (info.KByteFee * info.Bandwidth);
                        this.repository.DeductBalance(info.CustomerID, amount);
                    }
                    Utilities.WriteTraceLogError(CommonHelpers.DecodeBase64("VQBzAGUAcgAgACIA") + info.LoginID + CommonHelpers.DecodeBase64("IgAgAHcAYQBzACAAcgBlAG0AbwB2AGUAZAAgAGYAcgBvAG0AIABDAG8AbgBuAGUAYwB0AGUAZAAgAHQAYQBiAGwAZQAuAA=="));
                }
            }
            if (Evolynx.RADIUS.Common.Settings.Instance.Radius.Enable_Disconnect_Message)
            {
                foreach (ConnectedInfo connectedInfo in this.repository.GetConnectedUsers())
                {
                    ClientInfo client = Evolynx.RADIUS.Common.Settings.Instance.Clients.GetClient(connectedInfo.NasIP);
                    if (client.IncomingPort != 0)
                    {
                        if (connectedInfo.ExpirationDate <= DateTime.Now)
                        {
                            this.SendDisconnectMessage(connectedInfo, client);
                        }
                        else if ((((connectedInfo.BillingModel == 1) || (connectedInfo.MinuteFee < 0M)) || (connectedInfo.MinuteFee2 < 0M)) && ((connectedInfo.MinuteFee != 0M) || (connectedInfo.MinuteFee2 != 0M)))
                        {
                            decimal balance = connectedInfo.Balance;
                            // The timeout is measured from the stored session start, using the
                            // service's own time window.
                            TimeSpan timeOfDay = connectedInfo.StartTime.TimeOfDay;
                            // The uint result widens to long; the unlimited case comes back as
                            // int.MaxValue seconds.
                            long sessionTimeout = this.CalculateSessionTimeout(ref balance, ref timeOfDay, DateTime.Parse(connectedInfo.ServiceStart).TimeOfDay, DateTime.Parse(connectedInfo.ServiceEnd).TimeOfDay, connectedInfo.MinuteFee, connectedInfo.MinuteFee2);
                            if (DateTime.Now.Subtract(connectedInfo.StartTime).TotalSeconds > sessionTimeout)
                            {
                                this.SendDisconnectMessage(connectedInfo, client);
                            }
                        }
                    }
                }
            }
            this.repository.RunMaintenance();
            Trace.WriteLineIf(Evolynx.RADIUS.Common.Settings.Instance.Log.LogMode.TraceVerbose, CommonHelpers.DecodeBase64("DQAKAA==") + DateTime.Now.ToString() + CommonHelpers.DecodeBase64("OgAgAFMAYwBoAGUAZAB1AGwAZQBkACAATQBhAGkAbgB0AGUAbgBhAG4AYwBlACAAUAByAG8AYwBlAHMAcwAgAEMAbwBtAHAAbABlAHQAZQBkAC4A"));
            // Flushes so the completion line reaches the listeners as soon as the sweep ends.
            Trace.Flush();
        }

        public void TruncateErrorLog()
        {
            this.repository.ClearErrorLog();
        }

        public long WriteError(string Message, long ErrorID)
        {
            return this.repository.WriteError(Message, ErrorID);
        }

        /// <summary>
        /// Builds the record from the configured user-name attribute, NAS address, port, framed
        /// address and session id, stamped with the current time.
        /// </summary>
        private AccountingInfo CreateAccountingInfo(RadiusPacket Packet)
        {
            return new AccountingInfo(Packet.GetAttribStringValue(Evolynx.RADIUS.Common.Settings.Instance.Radius.UserNameAttribute), Packet.GetAttribStringValue(AttributeCodes.NasIpAddress), Packet.GetAttribStringValue(AttributeCodes.NasPort), Packet.GetAttribStringValue(AttributeCodes.FramedIpAddress), Packet.GetAttribStringValue(AttributeCodes.AcctSessionId), DateTime.Now);
        }

        private void FillAccountingInfo(RadiusPacket Packet, ref AccountingInfo Info)
        {
            Info.BySeconds = Evolynx.RADIUS.Common.Settings.Instance.Radius.BySeconds;
            // TotalTime is in seconds, as the session-time attribute gives it.
            Info.TotalTime = Packet.GetAttribIntegerValue(AttributeCodes.AcctSessionTime);
            Info.InOctets = Packet.GetAttribIntegerValue(AttributeCodes.AcctInputOctets);
            // When the gigawords attribute, checked by an encoded name, is present, its count
            // times 2^32 is added. Example: 1 gigaword plus 100 octets gives 4294967396.
            if (Packet.GetAttribValue(CommonHelpers.DecodeBase64("QQBjAGMAdAAtAEkAbgBwAHUAdAAtAEcAaQBnAGEAdwBvAHIAZABzAA==")) != null)
            {
                Info.InOctets += Convert.ToUInt64(Packet.GetAttribIntegerValue(AttributeCodes.AcctInputGigawords)) * 4294967296UL;
            }
            Info.OutOctets = Convert.ToUInt64(Packet.GetAttribIntegerValue(AttributeCodes.AcctOutputOctets));
            if (Packet.GetAttribValue(CommonHelpers.DecodeBase64("QQBjAGMAdAAtAE8AdQB0AHAAdQB0AC0ARwBpAGcAYQB3AG8AcgBkAHMA")) != null)
            {
                Info.OutOctets += Convert.ToUInt64(Packet.GetAttribIntegerValue(AttributeCodes.AcctOutputGigawords)) * 4294967296UL;
            }
            Info.TerminationCause = Packet.GetAttribIntegerValue(AttributeCodes.AcctTerminateCause);
            // This overwrites the time set in CreateAccountingInfo, so it holds the time the
            // packet was processed.
            Info.StartTime = DateTime.Now;
        }

        /// <summary>
        /// Returns how many seconds Balance pays for from time of day Now, walking one pricing
        /// period at a time through recursion. Each fully paid period is taken off Balance, and Now
        /// moves to the first second after that period, so callers see both change. It stops where
        /// the money runs out, at a closed period, or at the unlimited case.
        /// </summary>
        private uint CalculateSessionTimeout(ref decimal Balance, ref TimeSpan Now, TimeSpan Start, TimeSpan End, decimal Fee1, decimal Fee2)
        {
            TimeSpan periodEnd;
            uint seconds;
            decimal fee;
            if (Balance < 0M)
            {
                Balance = 0M;
            }
            // Uses the same inclusive window test as Authenticate, so both agree on which fee
            // applies.
            if ((TimeSpan.Compare(Start, Now) <= 0) && (TimeSpan.Compare(Now, End) <= 0))
            {
                fee = Fee1;
                periodEnd = End;
            }
            else
            {
                fee = Fee2;
                // Outside the window, the period ends at Start when it is still ahead today, and
                // otherwise at 23:59:59.
                if (TimeSpan.Compare(Start, Now) > 0)
                {
                    periodEnd = Start;
                }
                else
                {
                    periodEnd = new TimeSpan(23, 59, 59);
                }
            }
            // A closed period allows no further time, even if earlier periods were paid for.
            if (fee < 0M)
            {
                return 0;
            }
            // A period with no fee is free: the session runs on through it; where no period with a fee ever follows, nothing limits it.
            if ((fee == 0M) && ((fee == Fee1) ? ((Start == TimeSpan.Zero) && (End == new TimeSpan(23, 59, 59))) : (TimeSpan.Compare(End, Start) <= 0)))
            {
                return int.MaxValue;
            }
            // Turns the per-minute fee into a per-second fee, so 0.60 becomes 0.01.
            fee /= 60M;
            // The +1 counts the closing second of the period. Example: from 19:59:00 to 20:00:00
            // gives 61 seconds.
            seconds = Convert.ToUInt32(periodEnd.Subtract(Now).TotalSeconds) + 1;
            // Trace with window 08:00–20:00, Fee1 0.60, Fee2 0.30, Balance 10, Now 19:50:00:
            // period 1 costs 601*0.01 = 6.01, leaving 3.99 with Now at 20:00:01. Period 2 would
            // need 14399*0.005, which is more than 3.99, so it returns 3.99/0.005 = 798. The total
            // is 601 + 798 = 1399 seconds.
            if ((Convert.ToDecimal(seconds) * fee) > Balance)
            {
                // The decimal-to-uint conversion rounds to the nearest whole second.
                seconds = Convert.ToUInt32(Balance / fee);
            }
            else
            {
                Balance -= seconds * fee;
                Now = periodEnd.Add(TimeSpan.FromSeconds(1));
                // Passing 23:59:59 rolls Now over to one day, and subtracting whole days brings it
                // back to 00:00:00.
                if (Now.Days > 0)
                {
                    Now = Now.Subtract(TimeSpan.FromDays(Now.Days));
                }
                seconds += this.CalculateSessionTimeout(ref Balance, ref Now, Start, End, Fee1, Fee2);
            }
            return seconds;
        }

        private void LogPacket(RadiusPacket Packet, string TargetIP)
        {
            this.repository.LogPacket(Packet, TargetIP);
        }

        /// <summary>
        /// Every matching surcharge adds to the totals. Type 0 raises both per-minute fees by its
        /// value; any other type adds to the one-off ConnectionFee. ServiceID is only read here.
        /// </summary>
        private void ApplySurcharges(RadiusPacket Packet, ref int ServiceID, ref decimal MinuteFee1, ref decimal MinuteFee2, ref decimal ConnectionFee)
        {
            HybridDictionary dictionary = this.repository.LoadSurcharges(ServiceID);
            foreach (Surcharge surcharge in dictionary.Values)
            {
                if (this.EvaluateCondition(Packet, surcharge.EvalName, surcharge.EvalType, surcharge.EvalValue))
                {
                    if (surcharge.Type == 0)
                    {
                        MinuteFee1 += surcharge.Value;
                        MinuteFee2 += surcharge.Value;
                    }
                    else
                    {
                        ConnectionFee += surcharge.Value;
                    }
                }
            }
        }

        /// <summary>
        /// An empty attribute name means there is no condition, so the result is true. A missing
        /// attribute makes the result false, and an unknown CompareType leaves it true.
        /// </summary>
        private bool EvaluateCondition(RadiusPacket Packet, string EvalAttribName, EvaluationType CompareType, string CompareValue)
        {
            bool matches = true;
            if (EvalAttribName != string.Empty)
            {
                string attribStringValue = Packet.GetAttribStringValue(EvalAttribName);
                // For the name given by this encoded string, the sending client's IP is compared
                // instead of a packet attribute.
                if (EvalAttribName == CommonHelpers.DecodeBase64("QwBsAGkAZQBuAHQALQBJAFAALQBBAGQAZAByAGUAcwBzAA=="))
                {
                    attribStringValue = Packet.Client.IP;
                }
                if (attribStringValue == null)
                {
                    return false;
                }
                long number;
                long limit;
                // The order is numeric only when both sides parse as long, so "9" is less than
                // "10"; otherwise it is a culture-sensitive string comparison, in which "9" sorts
                // after "10".
                int order = (long.TryParse(attribStringValue, out number) && long.TryParse(CompareValue, out limit)) ? number.CompareTo(limit) : attribStringValue.CompareTo(CompareValue);
                switch (CompareType)
                {
                    case EvaluationType.Equal:
                        // Equal and NotEqual compare the raw strings, so "010" does not equal "10"
                        // even though both order as equal numbers.
                        if (attribStringValue != CompareValue)
                        {
                            matches = false;
                        }
                        return matches;

                    case EvaluationType.NotEqual:
                        if (attribStringValue == CompareValue)
                        {
                            matches = false;
                        }
                        return matches;

                    case EvaluationType.LessThan:
                        if (order >= 0)
                        {
                            matches = false;
                        }
                        return matches;

                    case EvaluationType.LessThanEqual:
                        if (order > 0)
                        {
                            matches = false;
                        }
                        return matches;

                    case EvaluationType.GreaterThan:
                        if (order <= 0)
                        {
                            matches = false;
                        }
                        return matches;

                    case EvaluationType.GreaterThanEqual:
                        if (order < 0)
                        {
                            matches = false;
                        }
                        return matches;

                    case EvaluationType.Contains:
                        if (attribStringValue.IndexOf(CompareValue) == -1)
                        {
                            matches = false;
                        }
                        return matches;

                    case EvaluationType.StartsWith:
                        if (!attribStringValue.StartsWith(CompareValue))
                        {
                            matches = false;
                        }
                        return matches;

                    case EvaluationType.EndsWith:
                        if (!attribStringValue.EndsWith(CompareValue))
                        {
                            matches = false;
                        }
                        return matches;
                }
                return matches;
            }
            matches = true;
            return matches;
        }

        /// <summary>
        /// Returns null only for malformed XML, after logging it; other load errors such as a
        /// missing file are not caught. Children of the root element set From, Subject and Body by
        /// their lowercased names, and a later duplicate overwrites an earlier one.
        /// </summary>
        private MailMessage LoadMessage(string FileName)
        {
            XmlDocument document = new XmlDocument();
            // With no resolver, external DTDs and entities are not fetched while loading.
            document.XmlResolver = null;
            try
            {
                document.Load(AppDomain.CurrentDomain.BaseDirectory + FileName);
            }
            catch (XmlException exception)
            {
                Evolynx.RADIUS.Common.Settings.Instance.RadiusLog.WriteEntry(CommonHelpers.DecodeBase64("DQAKAEUAcgByAG8AcgAgAGkAbgAgAEwAbwBhAGQATQBlAHMAcwBhAGcAZQA6ACAAKAA=") + FileName + CommonHelpers.DecodeBase64("KQA=") + Utilities.GetAllErrorMessages(exception), EventLogEntryType.Error);
                return null;
            }
            MailMessage message = new MailMessage();
            foreach (XmlNode node in document.DocumentElement.ChildNodes)
            {
                string nodeName = node.Name.ToLower();
                if (nodeName == CommonHelpers.DecodeBase64("ZgByAG8AbQA="))
                {
                    message.From = new MailAddress(node.InnerText);
                }
                else if (nodeName == CommonHelpers.DecodeBase64("cwB1AGIAagBlAGMAdAA="))
                {
                    message.Subject = node.InnerText;
                }
                else if (nodeName == CommonHelpers.DecodeBase64("YgBvAGQAeQA="))
                {
                    foreach (XmlNode node2 in node.ChildNodes)
                    {
                        // Each child of the body element adds its text plus a newline, in document
                        // order.
                        message.Body = (message.Body + node2.InnerText) + Environment.NewLine;
                    }
                }
            }
            return message;
        }

        private void SendDisconnectMessage(ConnectedInfo Info, ClientInfo Client)
        {
            // The counter is reduced modulo 255, so identifiers run from 0 to 254; for example, a
            // counter value of 256 gives 1.
            byte identifier = Convert.ToByte(((uint) Interlocked.Increment(ref packetIdentifier)) % 255);
            byte[] authenticator = new byte[0x10];
            RadiusPacket packet = new RadiusPacket(PacketType.DisconnectRequest, identifier, authenticator);
            packet.Client = Client;
            Evolynx.RADIUS.Common.Attribute attrib = Evolynx.RADIUS.Common.Dictionary.GetAttrib((int) AttributeCodes.NasIpAddress);
            attrib.SetValue(Info.NasIP);
            packet.SetAttrib(attrib, true);
            packet.SetAttrib(Evolynx.RADIUS.Common.Settings.Instance.Radius.UserNameAttribute, Info.LoginID, true);
            // The framed address and session id are added only when they are non-empty, which
            // narrows the request to one session.
            if (Info.IP != string.Empty)
            {
                attrib = Evolynx.RADIUS.Common.Dictionary.GetAttrib((int) AttributeCodes.FramedIpAddress);
                attrib.SetValue(Info.IP);
                packet.SetAttrib(attrib, true);
            }
            if (Info.AcctSessionId != string.Empty)
            {
                packet.SetAttrib(AttributeCodes.AcctSessionId, Info.AcctSessionId, true);
            }
            // IPAddress.Parse throws for an unparseable NasIP; that exception is not caught here.
            IPEndPoint remoteEP = new IPEndPoint(IPAddress.Parse(Info.NasIP), Client.IncomingPort);
            Socket socket = new Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp);
            try
            {
                packet.SendPacket(socket, remoteEP);
            }
            catch (SocketException exception)
            {
                Utilities.WriteTraceLogError(CommonHelpers.DecodeBase64("RQByAHIAbwByACAAcwBlAG4AZABpAG4AZwAgAHQAaABlACAARABpAHMAYwBvAG4AbgBlAGMAdAAtAE0AZQBzAHMAYQBnAGUAOgAgAA==") + exception.Message);
                return;
            }
            finally
            {
                socket.Close();
            }
            // The record keeps the session's original start time rather than the time of the
            // disconnect.
            this.repository.AddDisconnectRecord(new AccountingInfo(Info.LoginID, Info.NasIP, Info.NASPort, Info.IP, Info.AcctSessionId, Info.StartTime));
            Trace.WriteLineIf(Evolynx.RADIUS.Common.Settings.Instance.Log.LogMode.TraceError, CommonHelpers.DecodeBase64("DQAKAA==") + DateTime.Now.ToString() + CommonHelpers.DecodeBase64("OgAgAEQAaQBzAGMAbwBuAG4AZQBjAHQALQBNAGUAcwBzAGEAZwBlACAAdwBhAHMAIABzAGUAbgB0ACAAZgBvAHIAIAB1AHMAZQByACAAIgA=") + Info.LoginID + CommonHelpers.DecodeBase64("IgA="));
        }
    }
}
