/*
 * Wraps SqlClient for plain-text SQL commands. The overloads that take a connection string open
 * their own connection for each call and dispose it afterwards, and each one throws
 * ArgumentNullException for a null or empty string. The transaction overload runs on the caller's
 * connection and leaves commit or rollback to the caller.
 */
using System.Data;
using System.Data.SqlClient;
using System;

namespace RalveRen
{
    /// <summary>
    /// Helper methods for running SQL text commands through SqlClient.
    /// </summary>
    public class SQLHelper
    {
        /// <summary>
        /// Returns the rows-affected count reported by ExecuteNonQuery. A null parameters array
        /// runs the command without any parameters.
        /// </summary>
        public static int ExecuteNonQuery(string connectionString, string commandText, SqlParameter[] parameters)
        {
            if (String.IsNullOrEmpty(connectionString))
            {
                throw new ArgumentNullException("connectionString");
            }

            int retValue = 0;

            using (SqlConnection conn = new SqlConnection(connectionString))
            {
                conn.Open();
                using (SqlCommand cmd = new SqlCommand(commandText, conn))
                {
                    cmd.CommandType = CommandType.Text;
                    if (parameters != null)
                    {
                        cmd.Parameters.AddRange(parameters);
                    }

                    retValue = cmd.ExecuteNonQuery();
                }
                conn.Close();
            }
            return retValue;
        }

        /// <summary>
        /// The command runs on transaction.Connection, which must already be open. The parameters
        /// array must be non-null here because it goes straight to AddRange.
        /// </summary>
        public static int ExecuteNonQuery(SqlTransaction transaction, string commandText, SqlParameter[] parameters)
        {
            using (SqlCommand cmd = new SqlCommand(commandText, transaction.Connection, transaction))
            {
                cmd.CommandType = CommandType.Text;
                cmd.Parameters.AddRange(parameters);
                return cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Returns the first column of the first row. Because no parameters are accepted,
        /// commandText must be complete SQL.
        /// </summary>
        public static T ExecuteScalar<T>(string connectionString, string commandText)
        {
            if (String.IsNullOrEmpty(connectionString))
            {
                throw new ArgumentNullException("connectionString");
            }

            T returnValue = default(T);

            using (SqlConnection conn = new SqlConnection(connectionString))
            {
                conn.Open();
                using (SqlCommand cmd = new SqlCommand(commandText, conn))
                {
                    cmd.CommandType = CommandType.Text;
                    // The unboxing cast needs T to match the returned value's type exactly: an INT
                    // result works as int but throws InvalidCastException when read as long.
                    returnValue = (T)cmd.ExecuteScalar();
                }
                conn.Close();
            }
            return returnValue;
        }

        /// <summary>
        /// Fills a new DataSet with every result set the command returns. The adapter uses the
        /// connection that is already open and leaves it open.
        /// </summary>
        public static DataSet ExecuteDataset(string connectionString, string commandText)
        {
            if (String.IsNullOrEmpty(connectionString))
            {
                throw new ArgumentNullException("connectionString");
            }

            DataSet ds = new DataSet();

            using (SqlConnection conn = new SqlConnection(connectionString))
            {
                conn.Open();

                using (SqlCommand cmd = new SqlCommand(commandText, conn))
                {
                    cmd.CommandType = CommandType.Text;

                    using (SqlDataAdapter da = new SqlDataAdapter(cmd))
                    {
                        da.Fill(ds);
                    }
                }

                conn.Close();
            }

            return ds;
        }
    }
}
