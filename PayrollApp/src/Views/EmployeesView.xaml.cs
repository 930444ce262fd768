using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using PayrollApp.ViewModels;

namespace PayrollApp.Views
{
    public partial class EmployeesView : UserControl
    {
        public EmployeesView()
        {
            InitializeComponent();

            // PasswordBox.Password cannot be bound, so the box and the VM's Password are kept in
            // step here: typing sets the VM, and the VM clearing it (new / selected row) clears the box.
            DataContextChanged += (s, e) =>
            {
                if (e.OldValue is EmployeeViewModel old) old.PropertyChanged -= OnVmPropertyChanged;
                if (e.NewValue is EmployeeViewModel vm)  vm.PropertyChanged  += OnVmPropertyChanged;
            };
        }

        private void OnVmPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName != nameof(EmployeeViewModel.Password)) return;
            var pwd = ((EmployeeViewModel)sender).Password ?? "";
            if (PasswordBox.Password != pwd) PasswordBox.Password = pwd;
        }

        private void PasswordBox_PasswordChanged(object sender, RoutedEventArgs e)
        {
            if (DataContext is EmployeeViewModel vm) vm.Password = PasswordBox.Password;
        }
    }
}
