/*
 * A WPF page for choosing the MySQL database the payroll app uses. It reads server, port, user and
 * password from text boxes, lists server databases whose names contain "payroll_", and can create
 * a timestamped database or drop the selected one. OK only validates and reveals the stackSave
 * panel; its Yes link runs SaveMySQLDB, which stores server, port and database in Settings.Default
 * and the login in CredentialManagerHelper. It stores them only when the chosen database holds
 * exactly one matching AppInfo row. Each query opens its own connection built from the current
 * field values, so edits apply to the next action.
 */
using PayrollApp.Data;
using PayrollApp.Helpers;
using PayrollApp.Properties;
using HandyControl.Controls;
using MySql.Data.MySqlClient;
using System;
using System.Data;
using System.Diagnostics;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace PayrollApp.Database
{
    public partial class MySQLPage : Page
    {
        public MySQLPage()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Restores only server, port and the last saved database name; the user and password boxes
        /// stay empty, and the full list is fetched only when GetDBList runs.
        /// </summary>
        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // Setup MySQL
                txtServer.Text = Settings.Default.Server;
                txtPort.Text = Settings.Default.Port;

                // An empty saved name is skipped so the list never gets a blank entry that would
                // be selected below.
                if (!string.IsNullOrEmpty(Settings.Default.Database))
                {
                    txtDB.Items.Add(Settings.Default.Database);
                }

                if (txtDB.Items.Count > 0)
                {
                    txtDB.SelectedIndex = 0;
                }
            }
            catch (Exception ex)
            {
                HandyControl.Controls.MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// The null-conditional guards the case where the page is not hosted in a window, in which
        /// case nothing happens.
        /// </summary>
        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            System.Windows.Window.GetWindow(this)?.Close();
        }


        /// <summary>
        /// Checks all five fields, including the database, but does not connect; the real check
        /// happens in SaveMySQLDB once the user picks Yes on the revealed panel.
        /// </summary>
        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            if (string.IsNullOrEmpty(txtServer.Text) || string.IsNullOrEmpty(txtDB.Text) || string.IsNullOrEmpty(txtPort.Text) || string.IsNullOrEmpty(txtUid.Text) || string.IsNullOrEmpty(txtPassword.Password))
            {
                HandyControl.Controls.MessageBox.Show("All fields are required!", "Information", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                return;
            }

            stackSave.Visibility = Visibility.Visible;
        }

        private void btnCreate_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // The database field is not required here because a new name is generated below.
                if (string.IsNullOrEmpty(txtUid.Text) || string.IsNullOrEmpty(txtServer.Text) || string.IsNullOrEmpty(txtPort.Text) || string.IsNullOrEmpty(txtPassword.Password))
                {
                    HandyControl.Controls.MessageBox.Show("All fields are required!", "Information", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    return;
                }
     
                if (HandyControl.Controls.MessageBox.Show("This will create a new database or modify the selected one. Continue?", "Database", MessageBoxButton.YesNo, MessageBoxImage.Asterisk) == MessageBoxResult.No)
                {
                    return;
                }

                Mouse.OverrideCursor = Cursors.Wait;

                // The format gives day, month, two-digit year, hour and minute, so the name is
                // "payroll_" plus ten digits, which matches the filter in GetDBList.
                string strDB = $"payroll_{DateTime.Now:ddMMyyHHmm}";

                // The connection string carries the generated name and SslMode=Preferred; any
                // exception from Initialize skips the settings save and goes to the catch.
                DatabaseManager.Initialize($"Server={txtServer.Text};Port={txtPort.Text};Database={strDB};Uid={txtUid.Text};Pwd={txtPassword.Password}; SslMode=Preferred;");

                // Settings are saved before the list is refreshed, so they persist even if
                // GetDBList then fails and reports an error.
                Settings.Default.Server = txtServer.Text;
                Settings.Default.Database = strDB;
                Settings.Default.Port = txtPort.Text;
                Settings.Default.Save();


                CredentialManagerHelper.Save(txtUid.Text, txtPassword.Password);

                txtDB.Text = strDB;

                // Reloads the list through the Get handler, which clears the items and selects
                // index 0.
                btnGet_Click(sender, e);

                // Reselects the new name after the reload has reset the selection to the first
                // item.
                txtDB.SelectedItem = strDB;

                Mouse.OverrideCursor = null;
            }
            catch (Exception ex)
            {
                // There is no finally block in this method, so the cursor is reset on both the
                // success path and here.
                Mouse.OverrideCursor = null;
                HandyControl.Controls.MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private void hypYes_Click(object sender, RoutedEventArgs e)
        {
           SaveMySQLDB();
        }

        /// <summary>
        /// Connects straight to the chosen database and counts AppInfo rows for PayrollApp with
        /// SchemaVersion 1. A count of exactly one saves settings and credentials, turns Cancel
        /// into Close, hides the confirm panel and shows a tip for one second. A count of zero or
        /// above one shows an error. Any exception, such as an unreachable server or a missing
        /// AppInfo table, shows the "Invalid data" message instead.
        /// </summary>
        private void SaveMySQLDB()
        {
            try
            {
                Mouse.OverrideCursor = Cursors.Wait;

                string strDB = txtDB.Text;

                using (MySqlConnection con = new MySqlConnection($"Server={txtServer.Text};Port={txtPort.Text};Database={strDB};Uid={txtUid.Text};Pwd={txtPassword.Password}; SslMode=Preferred;"))
                {
                    con.Open();

                    // Check if the AppInfo record for PayrollApp exists
                    using (MySqlCommand cmd = new MySqlCommand("SELECT COUNT(*) FROM AppInfo WHERE AppName = 'PayrollApp' AND SchemaVersion = 1;", con))
                    {
                        // MySQL returns COUNT(*) as a 64-bit integer, hence the cast to long;
                        // duplicate rows give 2 and are rejected like a missing row.
                        if ((long)cmd.ExecuteScalar() == 1)
                        {
                            if (con.State == ConnectionState.Open)
                            {
                                Settings.Default.Server = txtServer.Text;
                                Settings.Default.Database = txtDB.Text;
                                Settings.Default.Port = txtPort.Text;
                                Settings.Default.Save();

                                CredentialManagerHelper.Save(txtUid.Text, txtPassword.Password);

                                btnCancel.Content = "Close";
                                stackSave.Visibility = Visibility.Collapsed;


                                txtTip.Text = "Database saved successfully.";
                                txtTip.Visibility = Visibility.Visible;

                                // The continuation is scheduled on the UI synchronization context
                                // so it can touch txtTip; the tip is hidden rather than collapsed,
                                // so the layout does not shift.
                                Task.Delay(1000).ContinueWith(_ =>
                                {
                                    txtTip.Visibility = Visibility.Hidden;
                                }, TaskScheduler.FromCurrentSynchronizationContext());
                            }
                            else
                            {
                                HandyControl.Controls.MessageBox.Show("Invalid connection or database!", "Error", MessageBoxButton.OK, MessageBoxImage.Error);
                            }
                        }
                        else
                        {
                            HandyControl.Controls.MessageBox.Show("Invalid connection or database!", "Error", MessageBoxButton.OK, MessageBoxImage.Error);
                        }
                    }

                    if (con.State == ConnectionState.Open)
                    {
                        con.Close();
                    }
                    
                    Mouse.OverrideCursor = null;
                }
                return;
            }
            catch (Exception) 
            {
                Mouse.OverrideCursor = null;
                HandyControl.Controls.MessageBox.Show("Invalid data!\nPlease check and try again.", "Information", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                return;
            }
            finally
            {
                Mouse.OverrideCursor = null;
            }
        }

        private void hypNo_Click(object sender, RoutedEventArgs e)
        {
            stackSave.Visibility = Visibility.Collapsed;
        }

        private void btnGet_Click(object sender, RoutedEventArgs e)
        {
            GetDBList();
        }

        /// <summary>
        /// The connection string has no Database part, so this connects at server level and reads
        /// every schema name from information_schema.SCHEMATA.
        /// </summary>
        private void GetDBList()
        {
            try
            {
                Mouse.OverrideCursor = Cursors.Wait;

                string strQuery = "select SCHEMA_NAME from information_schema.SCHEMATA;";

                using (MySqlConnection cnn = new MySqlConnection($"Server={txtServer.Text};Port={txtPort.Text};Uid={txtUid.Text};Pwd={txtPassword.Password};"))
                {
                    using (MySqlCommand cmd = new MySqlCommand(strQuery, cnn))
                    {
                        if (cnn.State != ConnectionState.Open)
                        {
                            cnn.Open();
                        }

                        DataTable dt = new DataTable();
                        MySqlDataAdapter adapter = new MySqlDataAdapter(cmd);
                        adapter.Fill(dt);

                        // The list is cleared only after Fill succeeds, so a failed query leaves
                        // the previous items in place.
                        txtDB.Items.Clear();

                        for (int i = 0; i < dt.Rows.Count; i++)
                        {
                            string strRow = dt.Rows[i]["SCHEMA_NAME"].ToString();

                            // The match is case-insensitive and anywhere in the name, so both
                            // "Payroll_x" and "old_payroll_x" are listed.
                            if (strRow.ToLower().Contains("payroll_"))
                            {
                                txtDB.Items.Add(strRow);
                            }
                        }
                        Mouse.OverrideCursor = null;

                        // An empty result leaves nothing selected and prompts the user to create a
                        // database.
                        if (txtDB.Items.Count > 0)
                        {
                            txtDB.SelectedIndex = 0;
                        }
                        else
                        {
                            HandyControl.Controls.MessageBox.Show("No database exists.\nPlease create a new database and try again.", "Information", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                        }
                    }
                }
            }
            catch (Exception) 
            {
                // Every failure, including network or server errors, is reported as a wrong
                // username or password.
                Mouse.OverrideCursor = null;
                HandyControl.Controls.MessageBox.Show("Username or password is incorrect.\nPlease check and try again.", "Information", MessageBoxButton.OK, MessageBoxImage.Asterisk);
            }
            finally
            {
                Mouse.OverrideCursor = null;
            }
        }

        /// <summary>
        /// Drops whatever text the database box holds, typed or selected, after a Yes/No prompt.
        /// </summary>
        private void btnDrop_Click(object sender, RoutedEventArgs e)
        {
            if (HandyControl.Controls.MessageBox.Show($"Drop database '{txtDB.Text}' from server?", "Database", MessageBoxButton.YesNo, MessageBoxImage.Asterisk) == MessageBoxResult.No)
            {
                return;
            }

            try
            {
                Mouse.OverrideCursor = Cursors.Wait;

                // Backticks in the name are doubled so the whole name stays one quoted identifier,
                // e.g. a`b becomes `a``b`.
                string strQuery = $"DROP DATABASE `{txtDB.Text.Replace("`", "``")}`;";

                using (MySqlConnection cnn = new MySqlConnection($"Server={txtServer.Text};Port={txtPort.Text};Uid={txtUid.Text};Pwd={txtPassword.Password};"))
                {
                    using (MySqlCommand cmd = new MySqlCommand(strQuery, cnn))
                    {
                        if (cnn.State != ConnectionState.Open)
                        {
                            cnn.Open();
                        }

                        cmd.ExecuteNonQuery();
                        // Reloads the list so the dropped name disappears and the first remaining
                        // database is selected.
                        GetDBList();
                    }
                }
            }
            catch (Exception ex)
            {
                HandyControl.Controls.MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
            finally
            {
                Mouse.OverrideCursor = null;
            }
        }

        private void Close_Click(object sender, RoutedEventArgs e)
        {
            System.Windows.Window.GetWindow(this)?.Close();
        }

        private void Hyperlink_Click(object sender, RoutedEventArgs e)
        {
            // UseShellExecute is set so the web address opens in the default browser instead of
            // being started as an executable.
            Process.Start(new ProcessStartInfo { FileName = "https://www.mysql.com/downloads/", UseShellExecute = true });
        }


        /// <summary>
        /// Pressing Enter in the password box loads the database list, and marking the event
        /// handled stops further key processing.
        /// </summary>
        private void txtPassword_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                GetDBList();
                e.Handled = true;
            }
        }
    }
}
