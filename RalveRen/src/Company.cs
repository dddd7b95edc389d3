/*
 * Reads companies from SQL Server: it loads one company by ID and tests whether any customer or
 * service row still points at a company. Each call opens its own connection from
 * Utility.GetConnectionString and passes the ID as an int parameter, and every query runs with a
 * NOLOCK hint.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace RalveRen
{
    public class Company
    {
        public Company()
        { }

        #region  "Properties"

        public int ID { get; set; }
        public string Name { get; set; }
        #endregion "Properties"

        #region "Methods"

        /// <summary>
        /// Returns null when no row has this ID; if several rows matched, only the first would be
        /// read.
        /// </summary>
        public static Company GetCompany(int CompanyID)
        {
            Company objCompany = null;
            using (SqlConnection connection = new SqlConnection(Utility.GetConnectionString()))
            {
                connection.Open();
                using (SqlCommand command = new SqlCommand("SELECT * FROM Companies WITH (NOLOCK) WHERE ID = @ID", connection))
                {
                    command.CommandType = CommandType.Text;
                    command.Parameters.Add(new SqlParameter("@ID", SqlDbType.Int)).Value = CompanyID;
                    using (SqlDataReader dr = command.ExecuteReader())
                    {
                        if (dr.HasRows)
                        {
                            dr.Read();
                            objCompany = new Company();
                            // Convert.ToString turns a DBNull name into an empty string rather
                            // than null.
                            objCompany.ID = Convert.ToInt32(dr["ID"]);
                            objCompany.Name = Convert.ToString(dr["Name"]);
                        }
                    }
                }
                connection.Close();
            }
            return objCompany;
        }

        public static bool HasCustomers(int CompanyID)
        {
            // Any count above zero means true; for example, 3 customers give true and 0 customers
            // give false.
            return Count("SELECT COUNT(ID) FROM Customers WITH (NOLOCK) WHERE CompanyID = @ID", CompanyID) != 0;
        }

        public static bool HasServices(int CompanyID)
        {
            return Count("SELECT COUNT(ID) FROM Services WITH (NOLOCK) WHERE CompanyID = @ID", CompanyID) != 0;
        }

        private static int Count(string query, int CompanyID)
        {
            int rtn = 0;
            using (SqlConnection conn = new SqlConnection(Utility.GetConnectionString()))
            {
                conn.Open();
                using (SqlCommand cmd = new SqlCommand(query, conn))
                {
                    cmd.CommandType = CommandType.Text;
                    cmd.Parameters.Add(new SqlParameter("@ID", SqlDbType.Int)).Value = CompanyID;
                    rtn = (int)cmd.ExecuteScalar();
                }
                conn.Close();
            }
            return rtn;
        }
        #endregion "Methods"
    }
}
