/*
 * Maps one row of the Customers table to a Customer object and back, using parameterised SQL over
 * a new SqlConnection for each call. GetCustomer reads a row into a new instance. Save inserts the
 * object when ID is 0 and stores the new identity in ID; otherwise it updates the row with that
 * ID. DateTime.MinValue stands for a missing date in both directions: Save writes it as NULL, and
 * GetCustomer leaves the property at MinValue when the column is NULL. Delete only sets the
 * Deleted flag, and AssignService passes its arguments and the current time to the AssignService
 * stored procedure.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace RalveRen
{
    public class Customer
    {
        public Customer()
        { }

        #region "Properties"
        /// <summary>
        /// Zero marks a customer that is not stored yet. Save chooses between INSERT and UPDATE on
        /// this value and sets it after an insert, so a second Save on the same object updates the
        /// row.
        /// </summary>
        public int ID { get; set; }
        public string FirstName { get; set; }
        public string MiddleName { get; set; }
        public string LastName { get; set; }
        public string Address1 { get; set; }
        public string Address2 { get; set; }
        public string City { get; set; }
        public string State { get; set; }
        public string ZIP { get; set; }
        public string Phone { get; set; }
        public string Fax { get; set; }
        public string Email { get; set; }
        public string IdentificationNumber { get; set; }
        /// <summary>
        /// DateTime.MinValue means no birth date. Save writes it as NULL, and GetCustomer leaves it
        /// at MinValue for a NULL column.
        /// </summary>
        public DateTime BirthDate { get; set; }
        public int MaxConn { get; set; }
        public bool Disable { get; set; }
        public bool Deleted { get; set; }
        public DateTime StartDate { get; set; }
        public DateTime EndDate { get; set; }
        public int CompanyID { get; set; }
        public int ServiceID { get; set; }
        /// <summary>
        /// Filled only by GetCustomer, from the Services table by ServiceID. Save does not write
        /// it.
        /// </summary>
        public string ServiceName { get; set; }
        public decimal Balance { get; set; }
        public bool EmailSent { get; set; }
        public bool UseIPPool { get; set; }
        /// <summary>
        /// GetCustomer reads it, but it is not in Save's INSERT or UPDATE, so a value set here is
        /// not stored.
        /// </summary>
        public DateTime FirstLoginDate { get; set; }
        #endregion "Properties"

        #region "Methods"

        /// <summary>
        /// Builds one of two statements, binds the same parameter set to either, and runs it. An
        /// UPDATE for an ID with no row changes nothing and does not raise an error here.
        /// </summary>
        public void Save()
        {
            string strSQL = "";
            if (ID == 0)
            {
                // The trailing SELECT assigns the identity created by this INSERT to the @ID
                // output parameter, which Save reads back after ExecuteNonQuery.
                strSQL = @"INSERT INTO Customers (FName, MName, LName, Address1, Address2, City, State, ZIP, Phone, 
                        Fax, Email, IdentificationNumber, BirthDate, MaxConn, Disable, Deleted, StartDate, 
                        EndDate, CompanyID, ServiceID, Balance, Email_Sent, Use_IP_Pool) 
                        VALUES (@FName, @MName, @LName, @Address1, @Address2, @City, @State, @ZIP, @Phone, 
                        @Fax, @Email, @IdentificationNumber, @BirthDate, @MaxConn, @Disable, @Deleted, @StartDate, 
                        @EndDate, @CompanyID, @ServiceID, @Balance, @Email_Sent, @Use_IP_Pool);
                        SELECT @ID = SCOPE_IDENTITY()";
            }
            else
            {
                // Every stored column is overwritten from the object, so a Customer built with
                // only some properties set writes NULL or defaults into the rest.
                strSQL = @"UPDATE Customers SET FName=@FName, MName=@MName, LName=@LName, Address1=@Address1, 
                        Address2=@Address2, City=@City, State=@State, ZIP=@ZIP, Phone=@Phone, Fax=@Fax, 
                        Email=@Email, IdentificationNumber=@IdentificationNumber, BirthDate=@BirthDate, 
                        MaxConn=@MaxConn, Disable=@Disable, Deleted=@Deleted, StartDate=@StartDate, 
                        EndDate=@EndDate, CompanyID=@CompanyID, ServiceID=@ServiceID, Balance=@Balance, 
                        Email_Sent=@Email_Sent, Use_IP_Pool=@Use_IP_Pool WHERE ID = @ID";
            }

            using (SqlConnection connection = new SqlConnection(Utility.GetConnectionString()))
            {
                connection.Open();
                using (SqlCommand command = new SqlCommand(strSQL, connection))
                {
                    command.CommandType = CommandType.Text;
                    // The size given for each text parameter is the most characters sent for it.
                    // Null strings are turned into DBNull by the loop further down.
                    command.Parameters.Add(new SqlParameter("@FName", SqlDbType.NVarChar, 30)).Value = FirstName;
                    command.Parameters.Add(new SqlParameter("@MName", SqlDbType.NVarChar, 30)).Value = MiddleName;
                    command.Parameters.Add(new SqlParameter("@LName", SqlDbType.NVarChar, 30)).Value = LastName;
                    command.Parameters.Add(new SqlParameter("@Address1", SqlDbType.NVarChar, 50)).Value = Address1;
                    command.Parameters.Add(new SqlParameter("@Address2", SqlDbType.NVarChar, 50)).Value = Address2;
                    command.Parameters.Add(new SqlParameter("@City", SqlDbType.NVarChar, 50)).Value = City;
                    command.Parameters.Add(new SqlParameter("@State", SqlDbType.NVarChar, 50)).Value = State;
                    command.Parameters.Add(new SqlParameter("@ZIP", SqlDbType.NVarChar, 50)).Value = ZIP;
                    command.Parameters.Add(new SqlParameter("@Phone", SqlDbType.NVarChar, 50)).Value = Phone;
                    command.Parameters.Add(new SqlParameter("@Fax", SqlDbType.NVarChar, 50)).Value = Fax;
                    command.Parameters.Add(new SqlParameter("@Email", SqlDbType.NVarChar, 50)).Value = Email;
                    command.Parameters.Add(new SqlParameter("@IdentificationNumber", SqlDbType.NVarChar, 50)).Value = IdentificationNumber;
                    // MinValue is the unset marker and is sent as NULL. SqlDbType.DateTime cannot
                    // hold DateTime.MinValue in any case.
                    if (BirthDate != DateTime.MinValue)
                    {
                        command.Parameters.Add(new SqlParameter("@BirthDate", SqlDbType.DateTime)).Value = BirthDate;
                    }
                    else
                    {
                        command.Parameters.Add(new SqlParameter("@BirthDate", SqlDbType.DateTime)).Value = DBNull.Value;
                    }
                    command.Parameters.Add(new SqlParameter("@MaxConn", SqlDbType.Int)).Value = MaxConn;
                    command.Parameters.Add(new SqlParameter("@Disable", SqlDbType.Bit)).Value = Disable;
                    command.Parameters.Add(new SqlParameter("@Deleted", SqlDbType.Bit)).Value = Deleted;
                    // Same MinValue-to-NULL rule as BirthDate, written as a conditional. The cast
                    // to object lets both branches share one type.
                    command.Parameters.Add(new SqlParameter("@StartDate", SqlDbType.DateTime)).Value = StartDate != DateTime.MinValue ? (object)StartDate : DBNull.Value;
                    command.Parameters.Add(new SqlParameter("@EndDate", SqlDbType.DateTime)).Value = EndDate != DateTime.MinValue ? (object)EndDate : DBNull.Value;
                    command.Parameters.Add(new SqlParameter("@CompanyID", SqlDbType.Int)).Value = CompanyID;
                    command.Parameters.Add(new SqlParameter("@ServiceID", SqlDbType.Int)).Value = ServiceID;
                    command.Parameters.Add(new SqlParameter("@Balance", SqlDbType.Decimal)).Value = Balance;
                    command.Parameters.Add(new SqlParameter("@Email_Sent", SqlDbType.Bit)).Value = EmailSent;
                    command.Parameters.Add(new SqlParameter("@Use_IP_Pool", SqlDbType.Bit)).Value = UseIPPool;
                    // For a new customer @ID is an output parameter that the INSERT's SELECT
                    // fills. Otherwise it carries the key for the UPDATE's WHERE clause.
                    if (ID != 0)
                    {
                        command.Parameters.Add(new SqlParameter("@ID", SqlDbType.Int)).Value = ID;
                    }
                    else
                    {
                        command.Parameters.Add(new SqlParameter("@ID", SqlDbType.Int)).Direction = ParameterDirection.Output;
                    }
                    // A parameter whose Value is null is not sent as SQL NULL, so every null
                    // property, such as an unset string, is replaced with DBNull before execution.
                    // The output @ID also passes through this loop.
                    foreach (SqlParameter parameter in command.Parameters)
                    {
                        if (parameter.Value == null) parameter.Value = DBNull.Value;
                    }
                    command.ExecuteNonQuery();
                    // ID is still 0 only on the insert path, so this reads the identity back. It
                    // arrives as an int because @ID is declared Int.
                    if (ID == 0)
                    {
                        ID = (int)command.Parameters["@ID"].Value;
                    }
                }
                connection.Close();
            }
        }

        /// <summary>
        /// Returns null when no customer has this ID, and only the first row is read. ServiceName
        /// comes from a subquery on Services by the row's ServiceID and becomes an empty string
        /// when no such service exists.
        /// </summary>
        public static Customer GetCustomer(int CustomerID)
        {
            Customer objCustomer = null;
            using (SqlConnection connection = new SqlConnection(Utility.GetConnectionString()))
            {
                connection.Open();
                // WITH (NOLOCK) reads without waiting for locks, so a row that another transaction
                // is changing can be returned in its uncommitted state.
                using (SqlCommand command = new SqlCommand(@"SELECT *, ServiceName = (SELECT Name FROM Services WITH (NOLOCK) WHERE ID = ServiceID) FROM Customers WITH (NOLOCK) WHERE ID = @ID", connection))
                {
                    command.CommandType = CommandType.Text;
                    command.Parameters.Add(new SqlParameter("@ID", SqlDbType.Int)).Value = CustomerID;
                    using (SqlDataReader dr = command.ExecuteReader())
                    {
                        if (dr.HasRows)
                        {
                            dr.Read();
                            objCustomer = new Customer();
                            objCustomer.ID = Convert.ToInt32(dr["ID"]);
                            // Convert.ToString turns a NULL column into an empty string, so every
                            // text property read here is non-null even when the column was NULL.
                            objCustomer.FirstName = Convert.ToString(dr["FName"]);
                            objCustomer.MiddleName = Convert.ToString(dr["MName"]);
                            objCustomer.LastName = Convert.ToString(dr["LName"]);
                            objCustomer.Address1 = Convert.ToString(dr["Address1"]);
                            objCustomer.Address2 = Convert.ToString(dr["Address2"]);
                            objCustomer.City = Convert.ToString(dr["City"]);
                            objCustomer.State = Convert.ToString(dr["State"]);
                            objCustomer.ZIP = Convert.ToString(dr["ZIP"]);
                            objCustomer.Phone = Convert.ToString(dr["Phone"]);
                            objCustomer.Fax = Convert.ToString(dr["Fax"]);
                            objCustomer.Email = Convert.ToString(dr["Email"]);
                            objCustomer.IdentificationNumber = Convert.ToString(dr["IdentificationNumber"]);
                            // A NULL date leaves the property at DateTime.MinValue, the same
                            // marker Save writes back as NULL.
                            if (dr["BirthDate"] != DBNull.Value)
                            {
                                objCustomer.BirthDate = Convert.ToDateTime(dr["BirthDate"]);
                            }
                            // These columns go through Convert without a DBNull check, so a NULL
                            // in any of them makes Convert throw.
                            objCustomer.MaxConn = Convert.ToInt32(dr["MaxConn"]);
                            objCustomer.Disable = Convert.ToBoolean(dr["Disable"]);
                            objCustomer.Deleted = Convert.ToBoolean(dr["Deleted"]);
                            if (dr["StartDate"] != DBNull.Value)
                            {
                                objCustomer.StartDate = Convert.ToDateTime(dr["StartDate"]);
                            }
                            if (dr["EndDate"] != DBNull.Value)
                            {
                                objCustomer.EndDate = Convert.ToDateTime(dr["EndDate"]);
                            }
                            objCustomer.CompanyID = Convert.ToInt32(dr["CompanyID"]);
                            objCustomer.ServiceID = Convert.ToInt32(dr["ServiceID"]);
                            objCustomer.ServiceName = Convert.ToString(dr["ServiceName"]);
                            objCustomer.Balance = Convert.ToDecimal(dr["Balance"]);
                            objCustomer.EmailSent = Convert.ToBoolean(dr["Email_Sent"]);
                            objCustomer.UseIPPool = Convert.ToBoolean(dr["Use_IP_Pool"]);
                            if (dr["FirstLoginDate"] != DBNull.Value)
                            {
                                objCustomer.FirstLoginDate = Convert.ToDateTime(dr["FirstLoginDate"]);
                            }
                        }
                    }
                }
                connection.Close();
            }
            return objCustomer;
        }

        /// <summary>
        /// Marks the customer as deleted by setting the Deleted flag. The row stays in the table,
        /// and GetCustomer still returns it.
        /// </summary>
        public static void Delete(int CustomerID)
        {
            using (SqlConnection connection = new SqlConnection(Utility.GetConnectionString()))
            {
                connection.Open();
                using (SqlCommand command = new SqlCommand("UPDATE Customers SET Deleted=1 WHERE ID = @ID", connection))
                {
                    command.CommandType = CommandType.Text;
                    command.Parameters.Add(new SqlParameter("@ID", SqlDbType.Int)).Value = CustomerID;
                    command.ExecuteNonQuery();
                }
                connection.Close();
            }
        }

        public static void AssignService(int CustomerID, int ServiceID, string OperatorID, int PayType, decimal Signup, decimal Monthly, decimal Usage, DateTime EndDate)
        {
            using (SqlConnection connection = new SqlConnection(Utility.GetConnectionString()))
            {
                connection.Open();
                using (SqlCommand command = new SqlCommand("AssignService", connection))
                {
                    command.CommandType = CommandType.StoredProcedure;
                    command.Parameters.Add(new SqlParameter("@Customer_ID", SqlDbType.Int)).Value = CustomerID;
                    command.Parameters.Add(new SqlParameter("@Service_ID", SqlDbType.Int)).Value = ServiceID;
                    command.Parameters.Add(new SqlParameter("@Operator_ID", SqlDbType.VarChar, 30)).Value = OperatorID;
                    command.Parameters.Add(new SqlParameter("@PayType", SqlDbType.Int)).Value = PayType;
                    command.Parameters.Add(new SqlParameter("@Signup", SqlDbType.Decimal)).Value = Signup;
                    command.Parameters.Add(new SqlParameter("@Monthly", SqlDbType.Decimal)).Value = Monthly;
                    command.Parameters.Add(new SqlParameter("@Usage", SqlDbType.Decimal)).Value = Usage;
                    command.Parameters.Add(new SqlParameter("@EndDate", SqlDbType.DateTime)).Value = EndDate;
                    command.Parameters.Add(new SqlParameter("@CurrentDate", SqlDbType.DateTime)).Value = DateTime.Now;
                    command.ExecuteNonQuery();
                }
                connection.Close();
            }
        }
        #endregion "Methods"
    }
}
