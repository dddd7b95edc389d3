using System.Web;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.Configuration;


namespace RalveRen
{
    public class Utility
    {
        public static string GetConnectionString()
        {
            return ConfigurationManager.ConnectionStrings["MelretroRADIUS"].ConnectionString;
        }

        public static string DisplayNewWindow(string URL)
        {
            return "<script language='javascript'>window.open('" + URL + "');</script>";
        }
    }


    public class Enums
    {
        public Enums() { }

        public enum EvaluationType
        {
            /// <summary>
            /// matches exact value
            /// </summary>
            EqualTo = 00,
            /// <summary>
            /// does not match value
            /// </summary>
            NotEqualTo = 01,
            /// <summary>
            /// lower than value
            /// </summary>
            LessThan = 02,
            /// <summary>
            /// lower than or equal to value
            /// </summary>
            LessThanOrEqual = 03,
            /// <summary>
            /// greater than value
            /// </summary>
            GreaterThan = 04,
            /// <summary>
            /// greater than or equal to
            /// </summary>
            GreaterThanOrEqual = 05,
            /// <summary>
            /// string contains text
            /// </summary>
            Contains = 20,
            /// <summary>
            /// string starts with value
            /// </summary>
            StartsWith = 21,
            /// <summary>
            /// string ends with value
            /// </summary>
            EndsWith = 22
        }

        public enum SurchargeType
        {
            PerMinute = 0,
            PerConnection = 1
        }
    }

}
