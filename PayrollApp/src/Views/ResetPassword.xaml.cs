using PayrollApp.Data;
using PayrollApp.ViewModels;
using System;
using System.Windows;

namespace PayrollApp.Views
{
    /// <summary>
    /// Sets a new password for an active employee who gives the user name and the employee code
    /// on record. The hash is made as at sign-in, so the new password works at once.
    /// </summary>
    public partial class ResetPassword : Window
    {
        private readonly EmployeeRepository _empRepo = new();

        public ResetPassword()
        {
            InitializeComponent();
        }

        private void Reset_Click(object sender, RoutedEventArgs e)
        {
            string user = txtUserName.Text.Trim();
            string code = txtEmployeeCode.Text.Trim();
            txtError.Text = null;

            if (user.Length == 0 || code.Length == 0 || NewPasswordBox.Password.Length == 0)
            {
                txtError.Text = "Please fill in every field.";
                return;
            }
            if (NewPasswordBox.Password != ConfirmPasswordBox.Password)
            {
                txtError.Text = "The new passwords do not match.";
                return;
            }

            try
            {
                // GetByUsername returns active employees only.
                var emp = _empRepo.GetByUsername(user);
                if (emp == null || !string.Equals(emp.EmployeeCode, code, StringComparison.OrdinalIgnoreCase))
                {
                    txtError.Text = "No active employee has this user name and employee code.";
                    return;
                }

                // Update rewrites every column, so the fully loaded employee is saved back.
                emp.PasswordHash = LoginViewModel.HashPassword(NewPasswordBox.Password);
                _empRepo.Update(emp);

                HandyControl.Controls.MessageBox.Show("Your password has been reset.", "Reset Password",
                    MessageBoxButton.OK, MessageBoxImage.Information);
                Close();
            }
            catch (Exception ex)
            {
                txtError.Text = $"Reset failed: {ex.Message}";
            }
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }
    }
}
