/*
 * Declares plain data holders with no logic of their own: connection details, login and tariff
 * settings, and two rule records that each pair a value with an evaluation attribute name, an
 * EvaluationType and a comparison value. The three structs are copied on assignment, while
 * LoginInfo is a class shared by reference.
 */
using System;
using Evolynx.RADIUS.Common.Enums;

namespace BusLayer
{
  /// <summary>
  /// No field has an initializer, so a default instance holds null strings, DateTime.MinValue dates
  /// and zero amounts.
  /// </summary>
  public struct ConnectedInfo
  {
    public string LoginID;
    public string IP;
    public string NasIP;
    public string NASPort;
    public string AcctSessionId;
    public DateTime StartTime;
    public decimal Balance;
    public string ServiceStart;
    public string ServiceEnd;
    public decimal MinuteFee;
    public decimal KByteFee;
    public decimal MinuteFee2;
    public DateTime ExpirationDate;
    public int BillingModel;
  }

  public struct CustomAttrib
  {
    public string Name;
    public string Value;
    public string EvalName;
    public EvaluationType EvalType;
    public string EvalValue;

    public CustomAttrib(string AttribName, string AttribValue, string EvalAttribName, EvaluationType CompareType, string CompareValue)
    {
      Name = AttribName;
      Value = AttribValue;
      EvalName = EvalAttribName;
      EvalType = CompareType;
      EvalValue = CompareValue;
    }

  }

  public class LoginInfo
  {
    public int CustomerID = 0;
    public string LoginID = String.Empty;
    public string Password = String.Empty;
    /// <summary>
    /// Unlike most of its neighbours this field has no initializer, so it starts at zero, just as
    /// EnableSurcharges starts false.
    /// </summary>
    public int MaxConn;
    /// <summary>
    /// new DateTime() equals DateTime.MinValue, the same value the field would hold with no
    /// initializer.
    /// </summary>
    public DateTime EndDate = new DateTime();
    public bool Disable = false;
    public int Connections = 0;
    public decimal Balance = 0;
    public int ServiceID = 0;
    public string DialedNumber = String.Empty;
    public int EAPType = 0;
    public string StartTime = String.Empty;
    public string EndTime = String.Empty;
    public string IP = String.Empty;
    public bool IsVoIP = false;
    // Tariff type
    public int BillingModel = 0;
    //Check tariff availabilty
    public bool ServiceDisable = false;
    // Surcharges
    public bool EnableSurcharges;
    //Backtariffing
    public int MinTime = 0;
    public decimal MinuteFee = 0;
    public decimal KByteFee = 0;
    public int MinTime2 = 0;
    public decimal MinuteFee2 = 0;
  }

  public struct Surcharge
  {
    public decimal Value;
    public int Type;
    public string EvalName;
    public EvaluationType EvalType;
    public string EvalValue;

    /// <summary>
    /// Same rule shape as CustomAttrib, but it carries a decimal amount and an int Type instead of
    /// a name and string value.
    /// </summary>
    public Surcharge(decimal SurchargeValue, int SurchargeType, string EvalAttribName, EvaluationType CompareType, string CompareValue)
    {
      Value = SurchargeValue;
      Type = SurchargeType;
      EvalName = EvalAttribName;
      EvalType = CompareType;
      EvalValue = CompareValue;
    }
  }
}
