/*
 * Shows the statutory schemes of the current SettingsViewModel as hand-built grid rows, one for
 * each scheme in Schemes, and writes every edit straight back onto that scheme object. The view
 * tracks whichever SettingsViewModel is its DataContext. It listens to that model's
 * PropertyChanged and rebuilds the whole panel when Schemes is announced as changed. Deleting a
 * row removes a scheme that has a positive Id from the database first, then takes it out of
 * Schemes and rebuilds. Two buttons open the update and about dialogs modally.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using PayrollApp.Data;
using PayrollApp.ViewModels;

namespace PayrollApp.Views
{
    public partial class SettingsView : UserControl
    {
        public SettingsView()
        {
            InitializeComponent();

            // Re-render the scheme rows whenever Schemes changes on the VM
            DataContextChanged += (s, e) =>
            {
                // Unhook from old VM
                if (e.OldValue is SettingsViewModel old)
                    old.PropertyChanged -= OnVmPropertyChanged;

                // Hook into new VM and render initial rows
                if (e.NewValue is SettingsViewModel vm)
                {
                    // Subscribing here and unsubscribing from the old model above keeps a replaced
                    // view model from rebuilding this panel with stale data.
                    vm.PropertyChanged += OnVmPropertyChanged;
                    RebuildSchemeRows(vm);
                }
            };
        }

        private void OnVmPropertyChanged(object? sender, PropertyChangedEventArgs e)
        {
            // Other property changes are ignored because only the Schemes collection affects the
            // rows.
            if (e.PropertyName != nameof(SettingsViewModel.Schemes))
                return;

            // Rebuild on UI thread
            Dispatcher.Invoke(() => RebuildSchemeRows(DataContext as SettingsViewModel));
        }

        /// <summary>
        /// Full imperative rebuild of the scheme rows panel.
        /// Clears the StackPanel and recreates rows from current vm.Schemes.
        /// </summary>
        private void RebuildSchemeRows(SettingsViewModel vm)
        {
            // The panel is cleared before the null check, so a null view model or a null Schemes
            // leaves the panel empty rather than showing old rows.
            SchemesPanel.Children.Clear();
            if (vm?.Schemes == null) return;

            foreach (var scheme in vm.Schemes)
            {
                SchemesPanel.Children.Add(BuildSchemeRow(scheme, vm));
            }
        }

        /// <summary>
        /// Builds one six-column row for a scheme. Each editor holds the scheme object directly, so
        /// edits change the model in memory at once and nothing is saved here. Initial values are
        /// set in the initializers before the handlers are attached, so building a row never writes
        /// back to the scheme.
        /// </summary>
        private UIElement BuildSchemeRow(Models.StatutoryScheme scheme, SettingsViewModel vm)
        {
            var row = new Grid { Margin = new Thickness(0, 0, 0, 6) };
            // Columns: AuthorityName | Description | Employee% | Employer% | Active | Delete
            row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(150) });
            row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(90) });
            row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(100) });
            row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(60) });
            row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(36) });

            // AuthorityName
            var txName = MakeTextBox(scheme.AuthorityName, new Thickness(0, 0, 6, 0));
            txName.TextChanged += (s, _) => scheme.AuthorityName = txName.Text;
            Grid.SetColumn(txName, 0);
            row.Children.Add(txName);

            // Description
            var txDesc = MakeTextBox(scheme.Description, new Thickness(0, 0, 6, 0));
            txDesc.TextChanged += (s, _) => scheme.Description = txDesc.Text;
            Grid.SetColumn(txDesc, 1);
            row.Children.Add(txDesc);

            // EmployeeRate
            var txEmployeeRate = MakeTextBox(scheme.EmployeeRate.ToString("N2"),
                new Thickness(0, 0, 6, 0), TextAlignment.Right);
            // Text that does not parse keeps the last valid rate. For example, "7.5" sets 7.5,
            // while "7.5x" leaves the rate unchanged. The N2 display text, such as "1,234.50",
            // parses back because decimal.TryParse accepts group separators.
            txEmployeeRate.TextChanged += (s, _) =>
            {
                if (decimal.TryParse(txEmployeeRate.Text, out var v)) scheme.EmployeeRate = v;
            };
            Grid.SetColumn(txEmployeeRate, 2);
            row.Children.Add(txEmployeeRate);

            // EmployerRate
            var txEmployerRate = MakeTextBox(scheme.EmployerRate.ToString("N2"),
                new Thickness(0, 0, 6, 0), TextAlignment.Right);
            txEmployerRate.TextChanged += (s, _) =>
            {
                if (decimal.TryParse(txEmployerRate.Text, out var v)) scheme.EmployerRate = v;
            };
            Grid.SetColumn(txEmployerRate, 3);
            row.Children.Add(txEmployerRate);

            // IsActive
            var chk = new CheckBox
            {
                IsChecked = scheme.IsActive,
                Margin = new Thickness(8, 0, 0, 0),
                VerticalAlignment = VerticalAlignment.Center
            };
            // IsChecked is set before these handlers are attached, so the starting state is not
            // written back.
            chk.Checked += (s, _) => scheme.IsActive = true;
            chk.Unchecked += (s, _) => scheme.IsActive = false;
            Grid.SetColumn(chk, 4);
            row.Children.Add(chk);

            // Delete
            var btnDel = new Button
            {
                Content = "✕",
                Width = 30,
                Height = 30,
                Margin = new Thickness(4, 0, 0, 0),
                Background = new System.Windows.Media.SolidColorBrush(
                    System.Windows.Media.Color.FromRgb(220, 38, 38)),
                Foreground = System.Windows.Media.Brushes.White,
                BorderThickness = new Thickness(0),
                Cursor = System.Windows.Input.Cursors.Hand,
                FontSize = 11,
                VerticalAlignment = VerticalAlignment.Center
            };
            // Only a positive Id counts as persisted. A scheme with Id 0 or below is removed from
            // memory only.
            btnDel.Click += (s, _) =>
            {
                // Remove from DB if it has an Id
                if (scheme.Id > 0)
                {
                    try
                    {
                        new StatutorySchemeRepository().Delete(scheme.Id);
                    }
                    catch (System.Exception ex)
                    {
                        // The row stays, since the scheme is still in the database.
                        HandyControl.Controls.MessageBox.Show("Failed to delete scheme:\n" + ex.Message, "Error",
                            MessageBoxButton.OK, MessageBoxImage.Error);
                        // Returning here skips the removal, so the list still matches the database
                        // after a failed delete.
                        return;
                    }
                }
                vm.Schemes.Remove(scheme);
                // The panel is rebuilt directly because the view-model handler reacts only to a
                // PropertyChanged notification for Schemes.
                RebuildSchemeRows(vm);
            };
            Grid.SetColumn(btnDel, 5);
            row.Children.Add(btnDel);

            return row;
        }

        /// <summary>
        /// A null text becomes an empty string, so a missing name or description shows as a blank
        /// box.
        /// </summary>
        private static TextBox MakeTextBox(string text, Thickness margin,
            TextAlignment align = TextAlignment.Left) => new TextBox
            {
                Text = text ?? "",
                Margin = margin,
                Padding = new Thickness(6, 4, 6, 4),
                TextAlignment = align
            };

        private void Update_Click(object sender, RoutedEventArgs e)
        {
            // ShowDialog blocks until the update dialog closes.
            var dialog = new PayrollApp.UpdateApp.MainDialog();
            dialog.ShowDialog();
        }

        private void About_Click(object sender, RoutedEventArgs e)
        {
            var dlg = new AboutDialog();
            dlg.ShowDialog();
        }
    }
}
