/*
 * Maps one row of the Services table to an object and back. Save inserts when ID is 0 and stores
 * the new identity in ID; otherwise it updates the row with that ID. GetService loads one row by
 * ID or returns null, and HasCustomers reports whether any Customers row references a service.
 * Delete removes a service with its CustomAttribs and Surcharges rows. Each method opens its own
 * connection from Utility.GetConnectionString and disposes it before returning.
 */
using System;
using System.Data.SqlClient;

namespace RalveRen
{
    /// <summary>
    /// Holds the fee, time and limit settings of one service. Save and GetService are the only code
    /// shown that moves the properties to and from the database, column for column.
    /// </summary>
    public class Service
    {
        /// <summary>
        /// An ID of 0 means the service is not yet stored. Save inserts the row and then sets ID to
        /// the generated identity.
        /// </summary>
        public int ID { get; set; }
        public string Name { get; set; }
        public int CompanyID { get; set; }
        public decimal SignupFee { get; set; }
        public decimal MonthlyFee { get; set; }
        /// <summary>
        /// Save sends StartTime and EndTime as NVarChar with a declared size of 8 characters.
        /// </summary>
        public string StartTime { get; set; }
        public string EndTime { get; set; }
        public decimal MinuteFee { get; set; }
        public int MinTime { get; set; }
        public decimal KByteFee { get; set; }
        public decimal MinuteFee2 { get; set; }
        public int MinTime2 { get; set; }
        public int MaxConn { get; set; }
        public int Duration { get; set; }
        /// <summary>
        /// This enum is backed by short, so Save writes it as a SmallInt and GetService unboxes it
        /// from that column.
        /// </summary>
        public BillingModeTypes BillingModel { get; set; }
        public short BillingDay { get; set; }
        public bool Disable { get; set; }
        public short EAPType { get; set; }
        public int MaxLogin { get; set; }
        public bool EnableSurcharges { get; set; }
        public decimal FirstCallFee { get; set; }
        public decimal ConnectionFee { get; set; }
        public decimal MaintenanceFee { get; set; }
        public int MaintenanceDays { get; set; }
        public bool Activate_On_First_Login { get; set; }
        /// <summary>
        /// Save sends this as Char(1).
        /// </summary>
        public string DurationType { get; set; }
        public bool IsVoIP { get; set; }

        public void Save()
        {
            string query = "";

            // Only exactly 0 selects INSERT. Any other value, negative ones included, selects an
            // UPDATE of the row with that ID.
            if (ID == 0)
            {
                // SCOPE_IDENTITY returns the identity made by this INSERT in the current scope, so
                // identities created by triggers on other tables do not leak in. The batch assigns
                // it to the @ID output parameter.
                query = @"INSERT INTO Services (CompanyID, Name, SignupFee, MonthlyFee, Duration, DurationType,
                        Activate_On_First_Login, BillingDay, MaxConn, MaxLogin, Disable, BillingModel,
                        EAPType, StartTime, EndTime, MinuteFee, MinTime, KByteFee, MinuteFee2, 
                        MinTime2, EnableSurcharges, FirstCallFee, ConnectionFee, MaintenanceFee, 
                        MaintenanceDays, IsVoIP) 
                        VALUES (@CompanyID, @Name, @SignupFee, @MonthlyFee, @Duration, @DurationType,
                        @Activate_On_First_Login, @BillingDay, @MaxConn, @MaxLogin, @Disable, @BillingModel,
                        @EAPType, @StartTime, @EndTime, @MinuteFee, @MinTime, @KByteFee, @MinuteFee2,
                        @MinTime2, @EnableSurcharges, @FirstCallFee, @ConnectionFee, @MaintenanceFee, 
                        @MaintenanceDays, @IsVoIP); SELECT @ID = SCOPE_IDENTITY()";
            }
            else
            {
                // Every column is rewritten from the current properties. An object built with only
                // some properties set writes 0 or false over the stored numeric and bool values,
                // so edits should start from an object filled by GetService.
                query = @"UPDATE Services SET CompanyID=@CompanyID, Name=@Name, SignupFee=@SignupFee, 
                        MonthlyFee=@MonthlyFee, Duration=@Duration, DurationType=@DurationType, 
                        Activate_On_First_Login=@Activate_On_First_Login, BillingDay=@BillingDay, 
                        MaxConn=@MaxConn, MaxLogin=@MaxLogin, Disable=@Disable, BillingModel=@BillingModel,
                        EAPType=@EAPType, StartTime=@StartTime, EndTime=@EndTime, MinuteFee=@MinuteFee, 
                        MinTime=@MinTime, KByteFee=@KByteFee, MinuteFee2=@MinuteFee2, MinTime2=@MinTime2, 
                        EnableSurcharges=@EnableSurcharges, FirstCallFee=@FirstCallFee, ConnectionFee=@ConnectionFee, 
                        MaintenanceFee=@MaintenanceFee, MaintenanceDays=@MaintenanceDays, IsVoIP=@IsVoIP WHERE ID=@ID";
            }

            using (SqlConnection conn = new SqlConnection(Utility.GetConnectionString()))
            {
                conn.Open();
                using (SqlCommand cmd = new SqlCommand(query, conn))
                {
                    cmd.CommandType = System.Data.CommandType.Text;
                    // SqlClient matches parameters by name, so their order here need not follow
                    // the column list. Both statements use the same set of parameters.
                    cmd.Parameters.Add(new SqlParameter("@CompanyID", System.Data.SqlDbType.Int)).Value = CompanyID;
                    cmd.Parameters.Add(new SqlParameter("@Name", System.Data.SqlDbType.NVarChar, 50)).Value = Name;
                    cmd.Parameters.Add(new SqlParameter("@SignupFee", System.Data.SqlDbType.Decimal)).Value = SignupFee;
                    cmd.Parameters.Add(new SqlParameter("@MonthlyFee", System.Data.SqlDbType.Decimal)).Value = MonthlyFee;
                    cmd.Parameters.Add(new SqlParameter("@Duration", System.Data.SqlDbType.Int)).Value = Duration;
                    cmd.Parameters.Add(new SqlParameter("@DurationType", System.Data.SqlDbType.Char, 1)).Value = DurationType;
                    cmd.Parameters.Add(new SqlParameter("@Activate_On_First_Login", System.Data.SqlDbType.Bit)).Value = Activate_On_First_Login;
                    cmd.Parameters.Add(new SqlParameter("@BillingDay", System.Data.SqlDbType.SmallInt)).Value = BillingDay;
                    cmd.Parameters.Add(new SqlParameter("@MaxConn", System.Data.SqlDbType.Int)).Value = MaxConn;
                    cmd.Parameters.Add(new SqlParameter("@MaxLogin", System.Data.SqlDbType.Int)).Value = MaxLogin;
                    cmd.Parameters.Add(new SqlParameter("@Disable", System.Data.SqlDbType.Bit)).Value = Disable;
                    // The cast to short matches the SmallInt type; the enum itself would otherwise
                    // be sent as its enum object.
                    cmd.Parameters.Add(new SqlParameter("@BillingModel", System.Data.SqlDbType.SmallInt)).Value = (short)BillingModel;
                    cmd.Parameters.Add(new SqlParameter("@EAPType", System.Data.SqlDbType.SmallInt)).Value = EAPType;
                    cmd.Parameters.Add(new SqlParameter("@StartTime", System.Data.SqlDbType.NVarChar, 8)).Value = StartTime;
                    cmd.Parameters.Add(new SqlParameter("@EndTime", System.Data.SqlDbType.NVarChar, 8)).Value = EndTime;
                    cmd.Parameters.Add(new SqlParameter("@MinuteFee", System.Data.SqlDbType.Decimal)).Value = MinuteFee;
                    cmd.Parameters.Add(new SqlParameter("@MinTime", System.Data.SqlDbType.Int)).Value = MinTime;
                    cmd.Parameters.Add(new SqlParameter("@KByteFee", System.Data.SqlDbType.Decimal)).Value = KByteFee;
                    cmd.Parameters.Add(new SqlParameter("@MinuteFee2", System.Data.SqlDbType.Decimal)).Value = MinuteFee2;
                    cmd.Parameters.Add(new SqlParameter("@MinTime2", System.Data.SqlDbType.Int)).Value = MinTime2;
                    cmd.Parameters.Add(new SqlParameter("@EnableSurcharges", System.Data.SqlDbType.Bit)).Value = EnableSurcharges;
                    cmd.Parameters.Add(new SqlParameter("@FirstCallFee", System.Data.SqlDbType.Decimal)).Value = FirstCallFee;
                    cmd.Parameters.Add(new SqlParameter("@ConnectionFee", System.Data.SqlDbType.Decimal)).Value = ConnectionFee;
                    cmd.Parameters.Add(new SqlParameter("@MaintenanceFee", System.Data.SqlDbType.Decimal)).Value = MaintenanceFee;
                    cmd.Parameters.Add(new SqlParameter("@MaintenanceDays", System.Data.SqlDbType.Int)).Value = MaintenanceDays;
                    cmd.Parameters.Add(new SqlParameter("@IsVoIP", System.Data.SqlDbType.Bit)).Value = IsVoIP;

                    // @ID is an input for UPDATE, where it selects the row. For INSERT it is an
                    // output, filled by SELECT @ID = SCOPE_IDENTITY().
                    if (ID != 0)
                    {
                        cmd.Parameters.Add(new SqlParameter("@ID", System.Data.SqlDbType.Int)).Value = ID;
                    }
                    else
                    {
                        cmd.Parameters.Add(new SqlParameter("@ID", System.Data.SqlDbType.Int)).Direction = System.Data.ParameterDirection.Output;
                    }

                    cmd.ExecuteNonQuery();

                    // Copying the generated key into ID means a second Save on the same object
                    // updates that row instead of inserting a duplicate.
                    if (ID == 0)
                    {
                        ID = (int)cmd.Parameters["@ID"].Value;
                    }
                }
                conn.Close();
            }
        }

        /// <summary>
        /// Returns null when no row has the given ID. Otherwise it maps the single matched row into
        /// a new Service.
        /// </summary>
        public static Service GetService(int ServiceID)
        {
            Service s = null;
            using (SqlConnection conn = new SqlConnection(Utility.GetConnectionString()))
            {
                conn.Open();
                // WITH (NOLOCK) reads without taking shared locks, so the row returned may reflect
                // changes that are not yet committed.
                using (SqlCommand cmd = new SqlCommand("SELECT * FROM Services WITH (NOLOCK) WHERE ID = @ID", conn))
                {
                    cmd.CommandType = System.Data.CommandType.Text;
                    cmd.Parameters.Add(new SqlParameter("@ID", System.Data.SqlDbType.Int)).Value = ServiceID;

                    using (SqlDataReader reader = cmd.ExecuteReader())
                    {
                        if (reader.HasRows)
                        {
                            reader.Read();
                            s = new Service();
                            // Convert.ToString turns a database NULL into an empty string. The
                            // numeric and bool Convert calls throw InvalidCastException on a NULL.
                            s.ID = Convert.ToInt32(reader["ID"]);
                            s.Name = Convert.ToString(reader["Name"]);
                            s.CompanyID = Convert.ToInt32(reader["CompanyID"]);
                            s.SignupFee = Convert.ToDecimal(reader["SignupFee"]);
                            s.MonthlyFee = Convert.ToDecimal(reader["MonthlyFee"]);
                            s.StartTime = Convert.ToString(reader["StartTime"]);
                            s.EndTime = Convert.ToString(reader["EndTime"]);
                            s.MinuteFee = Convert.ToDecimal(reader["MinuteFee"]);
                            s.MinTime = Convert.ToInt32(reader["MinTime"]);
                            // The reader's name lookup falls back to a case-insensitive match, so
                            // this spelling still finds the column that Save writes as KByteFee.
                            s.KByteFee = Convert.ToDecimal(reader["KbyteFee"]);
                            s.MinuteFee2 = Convert.ToDecimal(reader["MinuteFee2"]);
                            s.MinTime2 = Convert.ToInt32(reader["MinTime2"]);
                            s.MaxConn = Convert.ToInt32(reader["MaxConn"]);
                            s.Duration = Convert.ToInt32(reader["Duration"]);
                            // This is a direct unbox, not a Convert call. It works only when the
                            // column arrives as a boxed short, which matches the enum's underlying
                            // type.
                            s.BillingModel = (BillingModeTypes)reader["BillingModel"];
                            s.BillingDay = Convert.ToInt16(reader["BillingDay"]);
                            s.Disable = Convert.ToBoolean(reader["Disable"]);
                            s.EAPType = Convert.ToInt16(reader["EAPType"]);
                            s.MaxLogin = Convert.ToInt32(reader["MaxLogin"]);
                            s.EnableSurcharges = Convert.ToBoolean(reader["EnableSurcharges"]);
                            s.FirstCallFee = Convert.ToDecimal(reader["FirstCallFee"]);
                            s.ConnectionFee = Convert.ToDecimal(reader["ConnectionFee"]);
                            s.MaintenanceFee = Convert.ToDecimal(reader["MaintenanceFee"]);
                            s.MaintenanceDays = Convert.ToInt32(reader["MaintenanceDays"]);
                            s.Activate_On_First_Login = Convert.ToBoolean(reader["Activate_On_First_Login"]);
                            s.DurationType = Convert.ToString(reader["DurationType"]);
                            s.IsVoIP = Convert.ToBoolean(reader["IsVoIP"]);
                        }
                    }
                }
                conn.Close();
            }

            return s;
        }

        /// <summary>
        /// Returns true when at least one Customers row has this ServiceID. COUNT yields an int in
        /// SQL Server, so the unboxing cast below holds.
        /// </summary>
        public static bool HasCustomers(int ServiceID)
        {
            bool rtn = false;

            using (SqlConnection conn = new SqlConnection(Utility.GetConnectionString()))
            {
                conn.Open();
                using (SqlCommand cmd = new SqlCommand("SELECT COUNT(ID) FROM Customers WITH (NOLOCK) WHERE ServiceID = @ID", conn))
                {
                    cmd.CommandType = System.Data.CommandType.Text;
                    cmd.Parameters.Add(new SqlParameter("@ID", System.Data.SqlDbType.Int)).Value = ServiceID;
                    rtn = ((int)cmd.ExecuteScalar() != 0);
                }
                conn.Close();
            }

            return rtn;
        }

        public static void Delete(int ServiceID)
        {
            using (SqlConnection conn = new SqlConnection(Utility.GetConnectionString()))
            {
                conn.Open();
                using (SqlCommand cmd = new SqlCommand("DELETE FROM CustomAttribs WHERE ServiceID = @ID; DELETE FROM Surcharges WHERE ServiceID = @ID; DELETE FROM Services WHERE ID = @ID;", conn))
                {
                    cmd.CommandType = System.Data.CommandType.Text;
                    cmd.Parameters.Add(new SqlParameter("@ID", System.Data.SqlDbType.Int)).Value = ServiceID;
                    cmd.ExecuteNonQuery();
                }
                conn.Close();
            }
        }

        /// <summary>
        /// This enum is backed by short so that it maps to the SmallInt BillingModel column in both
        /// directions.
        /// </summary>
        public enum BillingModeTypes : short
        {
            Credit = 0,
            Debit = 1
        }
    }
}
