/*
 * Runs raw SQL text against MySQL through three helpers, each of which opens a new connection,
 * runs one command and closes it in finally. The connection string is built once, when the class
 * is first used, from the server settings and the credentials returned by
 * CredentialManagerHelper.Get. The helpers differ in how they fail: ExecuteNonQuery shows the
 * error and rethrows, ExecuteReader shows a fixed message and returns null, and ExecuteScalar
 * quietly returns zero converted to T.
 */
using MySql.Data.MySqlClient;
using PayrollApp.Helpers;
using System;
using System.Data;
using System.Windows;
using System.Windows.Input;

namespace PayrollApp.Database
{
    internal static class DoMySQL
    {
        /// <summary>
        /// A static field initializer runs during type initialization, so the exception
        /// GetSqlConnection throws when no username is stored surfaces as a
        /// TypeInitializationException on the first use of any DoMySQL member.
        /// </summary>
        private static string sqlConnection = GetSqlConnection();

        private static string GetSqlConnection()
        {
            var (username, password) = CredentialManagerHelper.Get();

            if (!string.IsNullOrEmpty(username))
            {
                return @$"Server={PayrollApp.Properties.Settings.Default.Server};
                        Port={PayrollApp.Properties.Settings.Default.Port};
                        Database={PayrollApp.Properties.Settings.Default.Database};
                        Uid={username};
                        Pwd={password};
                        SslMode=Preferred;";
            }
            else
            {
                throw new Exception("Database credentials not found.");
            }
        }

        public static void ExecuteNonQuery(string sqlCommand)
        {
            using MySqlConnection conn = new MySqlConnection(sqlConnection);
            using MySqlCommand cmd = new MySqlCommand(sqlCommand, conn);

            try
            {
                if (conn.State != ConnectionState.Open)
                    conn.Open();

                cmd.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                // Errors are shown in a dialog and then passed on, so callers know the command
                // failed.
                HandyControl.Controls.MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Hand);
                throw;
            }
            finally
            {
                if (conn.State == ConnectionState.Open)
                    conn.Close();
            }
        }

        /// <summary>
        /// The adapter fills the whole result set into the table before the connection closes.
        /// Callers must handle a null return, because every failure, including bad SQL, ends in the
        /// catch below.
        /// </summary>
        public static DataTable ExecuteReader(string sqlCommand)
        {
            using MySqlConnection conn = new MySqlConnection(sqlConnection);
            using MySqlCommand cmd = new MySqlCommand(sqlCommand, conn);

            try
            {
                if (conn.State != ConnectionState.Open)
                    conn.Open();

                DataTable dt = new DataTable();
                MySqlDataAdapter da = new MySqlDataAdapter(cmd);

                da.Fill(dt);

                return dt;
            }
            catch (Exception)
            {
                // Clears any cursor override a caller set, such as a wait cursor, so the normal
                // pointer shows while the dialog is open.
                Mouse.OverrideCursor = null;
                HandyControl.Controls.MessageBox.Show("No database is attached.\nPlease select a valid database or create a new one." , "Error", MessageBoxButton.OK, MessageBoxImage.Hand);
                return null;
            }
            finally
            {
                if (conn.State == ConnectionState.Open)
                    conn.Close();
            }
        }

        public static T ExecuteScalar<T>(string sqlCommand)
        {
            using MySqlConnection conn = new MySqlConnection(sqlConnection);
            using MySqlCommand cmd = new MySqlCommand(sqlCommand, conn);

            try
            {
                if (conn.State != ConnectionState.Open)
                    conn.Open();

                var result = cmd.ExecuteScalar();
                // ChangeType converts the provider's value type to T, for example a COUNT(*)
                // result of long 5 becomes int 5 when T is int. A NULL or missing result makes
                // ChangeType throw for value types, and the catch then returns 0.
                return (T)Convert.ChangeType(result, typeof(T));
            }
            catch (Exception)
            {
                // When T is string this gives "0", and when T is int it gives 0.
                return (T)Convert.ChangeType(0, typeof(T));
            }
            finally
            {
                if (conn.State == ConnectionState.Open)
                    conn.Close();
            }
        }

        public static void CloseConnection()
        {
            using MySqlConnection conn = new MySqlConnection(sqlConnection);

            if (conn.State == ConnectionState.Open)
                conn.Close();
        }
    }
}
