// Stand-in for the enums of the RADIUS server's library Evolynx.RADIUS.Common (which can't be had):
// only the members that the business layer, its repository and the example use.
using System;

namespace Evolynx.RADIUS.Common.Enums
{
    // The numbers the web pages store in CustomAttribs.EvaluateType and Surcharges.EvaluateType.
    public enum EvaluationType
    {
        Equal = 0,
        NotEqual = 1,
        LessThan = 2,
        LessThanEqual = 3,
        GreaterThan = 4,
        GreaterThanEqual = 5,
        Contains = 20,
        StartsWith = 21,
        EndsWith = 22
    }

    [Flags]
    public enum PacketLogFlags
    {
        Authentication = 1,
        AccountingStart = 2,
        AccountingStop = 4,
        Interim = 8,
        Detailed = 16
    }

    // Services.EAPType; no EAP method is carried out by the stand-in.
    public enum EAPTypes
    {
        None = 0
    }

    public enum PacketType : byte
    {
        AccessRequest = 1,
        AccountingRequest = 4,
        DisconnectRequest = 40
    }

    public enum AttributeType
    {
        String,
        Integer,
        IPAddress,
        Octets
    }

    // Standard RADIUS attribute numbers (RFC 2865, 2866, 2869).
    public enum AttributeCodes : byte
    {
        UserName = 1,
        UserPassword = 2,
        ChapPassword = 3,
        NasIpAddress = 4,
        NasPort = 5,
        ServiceType = 6,
        FramedIpAddress = 8,
        ReplyMessage = 18,
        AcctInputOctets = 42,
        AcctOutputOctets = 43,
        AcctSessionId = 44,
        AcctSessionTime = 46,
        AcctTerminateCause = 49,
        AcctInputGigawords = 52,
        AcctOutputGigawords = 53
    }
}
