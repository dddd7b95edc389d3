/*
 * Loads one row of the Operators table by UserID into an Operator, or returns null when there is
 * none. CompanyName is filled through Company.GetCompany only for a positive CompanyID. The
 * Service page caches the result in session, and other pages read CompanyID from that cached
 * object.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace RalveRen
{
    public class Operator
    {
        public Operator()
        { }

        #region  "Properties"

        public string UserID { get; set; }
        public string Password { get; set; }
        public int CompanyID { get; set; }
        public string Name { get; set; }
        public bool IsAdmin { get; set; }
        public bool IsDisabled { get; set; }
        public string CompanyName { get; set; }
        #endregion "Properties"

        #region "Methods"

        /// <summary>
        /// Returns null when no operator has this UserID; only the first row is read.
        /// </summary>
        public static Operator GetUser(string UserID)
        {
            Operator objOperator = null;
            using (SqlConnection connection = new SqlConnection(Utility.GetConnectionString()))
            {
                connection.Open();
                using (SqlCommand command = new SqlCommand("SELECT * FROM Operators WITH (NOLOCK) WHERE UserID = @UserID", connection))
                {
                    command.CommandType = CommandType.Text;
                    command.Parameters.Add(new SqlParameter("@UserID", SqlDbType.NVarChar, 50)).Value = UserID;
                    using (SqlDataReader dr = command.ExecuteReader())
                    {
                        if (dr.HasRows)
                        {
                            dr.Read();
                            objOperator = new Operator();
                            objOperator.UserID = Convert.ToString(dr["UserID"]);
                            objOperator.Password = Convert.ToString(dr["Password"]);
                            objOperator.Name = Convert.ToString(dr["Name"]);
                            objOperator.CompanyID = Convert.ToInt32(dr["CompanyID"]);
                            // For a CompanyID of 0 or less no company lookup is made, and
                            // CompanyName stays null.
                            if (objOperator.CompanyID > 0)
                            {
                                objOperator.CompanyName = Company.GetCompany(objOperator.CompanyID).Name;
                            }
                            // Administrator and Disable are converted without a DBNull check, so a
                            // NULL in either makes Convert.ToBoolean throw.
                            objOperator.IsAdmin = Convert.ToBoolean(dr["Administrator"]);
                            objOperator.IsDisabled = Convert.ToBoolean(dr["Disable"]);
                        }
                    }
                }
                connection.Close();
            }
            return objOperator;
        }
        #endregion "Methods"
    }
}
