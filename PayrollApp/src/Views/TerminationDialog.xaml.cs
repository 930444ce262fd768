/*
 * Runs the termination workflow for one employee. It shows the employee's profile, allowances and
 * current-year leave balance, and works out the length of service up to a chosen termination date.
 * It also manages an editable list of end-of-service items held in _items-style EosbRow wrappers
 * in _rows. Each row's controls write straight into its EosbItem. PersistEosb inserts new items
 * and updates existing ones, and it runs before saving, terminating and generating the settlement.
 * Terminating marks the employee inactive and sets the termination date. The service certificate
 * button is enabled only for inactive employees, and the terminate button only for active ones.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using Microsoft.Win32;
using PayrollApp.Data;
using PayrollApp.Models;
using PayrollApp.Reports;

namespace PayrollApp.Views
{
    public partial class TerminationDialog : Window
    {
        private readonly Employee _employee;
        private readonly EmployeeRepository _empRepo;
        private readonly EosbRepository _eosbRepo;
        private readonly CompensationRepository _compRepo;
        private readonly LeaveRepository _leaveRepo;
        private readonly string _companyName;
        /// <summary>
        /// Not read or written anywhere in this class. The item list actually used is _rows.
        /// </summary>
        private readonly List<EosbItem> _items = new();
        /// <summary>
        /// Holds one wrapper for each row currently shown in EosbPanel. This list, not the panel,
        /// is the source for totals, saving and the settlement.
        /// </summary>
        private readonly List<EosbRow> _rows = new();
        /// <summary>
        /// Starts as today and changes only when the date picker has a value. Terminate_Click and
        /// the settlement both use it.
        /// </summary>
        private DateTime _terminationDate = DateTime.Today;

        public TerminationDialog(Employee employee, EmployeeRepository empRepo,
            EosbRepository eosbRepo, CompensationRepository compRepo,
            LeaveRepository leaveRepo, string companyName)
        {
            _employee = employee;
            _empRepo = empRepo;
            _eosbRepo = eosbRepo;
            _compRepo = compRepo;
            _leaveRepo = leaveRepo;
            _companyName = companyName;
            InitializeComponent();

            TerminationDatePicker.SelectedDate = DateTime.Today;

            BindProfile();

            // Load saved EOSB items
            foreach (var item in _eosbRepo.GetByEmployee(employee.Id))
                AddRow(item);

            // The certificate is only offered once the employee is inactive, and termination only
            // while the employee is active. Terminate_Click flips both after a successful
            // termination.
            BtnServiceCert.IsEnabled = !employee.IsActive;
            BtnTerminate.IsEnabled = employee.IsActive;

            RefreshTotal();
        }

        // ── Populate profile fields ───────────────────────────────────────────
        private void BindProfile()
        {
            var emp = _employee;
            TxtName.Text = emp.FullName ?? "—";
            TxtCode.Text = emp.EmployeeCode ?? "—";
            TxtNationalId.Text = string.IsNullOrWhiteSpace(emp.NationalId) ? "—" : emp.NationalId!;
            TxtNationality.Text = string.IsNullOrWhiteSpace(emp.Nationality) ? "—" : emp.Nationality!;
            TxtHireDate.Text = emp.HireDate.ToString("dd MMMM yyyy");
            TxtSalary.Text = emp.MonthlySalary.ToString("N2");

            // Fixed allowances from compensation
            TxtAllowances.Text = _compRepo.GetTotalAllowances(emp.Id).ToString("N2");

            // Leave balance for current year
            var bal = _leaveRepo.GetBalance(emp.Id, DateTime.Today.Year);
            if (bal != null)
            {
                // Remaining days are the entitlement minus the days used. With the "0.##" format,
                // 21 - 4.5 shows as 16.5 and 20 - 0 shows as 20.
                decimal annualRem = bal.AnnualEntitlement - bal.AnnualUsed;
                decimal sickRem   = bal.SickEntitlement   - bal.SickUsed;
                TxtAnnualRemaining.Text = annualRem.ToString("0.##");
                TxtAnnualDetail.Text = $"Entitlement: {bal.AnnualEntitlement}  ·  Used: {bal.AnnualUsed}";
                TxtSickRemaining.Text = sickRem.ToString("0.##");
                TxtSickDetail.Text = $"Entitlement: {bal.SickEntitlement}  ·  Used: {bal.SickUsed}";
                TxtUnpaidDays.Text = bal.UnpaidDays.ToString("0.##");
            }
            else
            {
                TxtAnnualRemaining.Text = "—"; TxtAnnualDetail.Text = "No record for current year";
                TxtSickRemaining.Text = "—"; TxtSickDetail.Text = "No record for current year";
                TxtUnpaidDays.Text = "—";
            }

            // Service length up to today until a date is picked
            RecalcServiceLength(DateTime.Today);
        }

        /// <summary>
        /// Splits the time from hire date to endDate into full years, then full months, then
        /// leftover days. An end date before the hire date is clamped, which gives 0 – 0 – 0.
        /// </summary>
        private void RecalcServiceLength(DateTime endDate)
        {
            DateTime hire = _employee.HireDate;
            if (endDate < hire) endDate = hire;

            int years = 0, months = 0, days = 0;

            // Count full years
            DateTime cursor = hire;
            while (cursor.AddYears(years + 1) <= endDate) years++;
            // Months are counted by adding months to this year-aligned cursor each time, not by
            // stepping month by month, so a month-end hire day does not drift. Hire 2020-01-31,
            // end 2024-03-15: the year cursor lands on 2024-01-31, and one month gives 2024-02-29
            // while two months would pass the end date. The days remaining are 15, so the display
            // is "4 – 1 – 15" and the total months are 49.
            cursor = cursor.AddYears(years);

            // Count remaining full months
            while (cursor.AddMonths(months + 1) <= endDate) months++;
            cursor = cursor.AddMonths(months);

            // Remainder days
            days = (endDate - cursor).Days;

            // Display as Y-M-D
            TxtServiceDetailed.Text = $"{years}  –  {months}  –  {days}";
            TxtTotalMonths.Text = (years * 12 + months).ToString();
        }

        private void TerminationDate_Changed(object sender, SelectionChangedEventArgs e)
        {
            if (TerminationDatePicker.SelectedDate.HasValue)
            {
                // An empty picker keeps the previous termination date and service length.
                _terminationDate = TerminationDatePicker.SelectedDate.Value;
                RecalcServiceLength(_terminationDate);
            }
        }

        // ── Add empty row ─────────────────────────────────────────────────────
        private void AddEosbItem_Click(object sender, RoutedEventArgs e)
        {
            // The new item has Id 0, so PersistEosb inserts it on the next save.
            AddRow(new EosbItem { EmployeeId = _employee.Id });
            RefreshTotal();
        }

        /// <summary>
        /// Builds the editor row for one item and registers it in both _rows and EosbPanel, keeping
        /// the two in step. The handlers hold the row itself, so deleting or editing acts on that
        /// row's item.
        /// </summary>
        private void AddRow(EosbItem item)
        {
            var row = new EosbRow { Item = item };

            var grid = new Grid { Margin = new Thickness(0, 0, 0, 6) };
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(180) });
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(120) });
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(36) });

            var txName = new TextBox { Text = item.CustomName ?? "", Padding = new Thickness(6, 4, 6, 4), Margin = new Thickness(0, 0, 6, 0) };
            txName.TextChanged += (s, _) => row.Item.CustomName = txName.Text;
            Grid.SetColumn(txName, 0);
            grid.Children.Add(txName);

            var txDesc = new TextBox { Text = item.Description ?? "", Padding = new Thickness(6, 4, 6, 4), Margin = new Thickness(0, 0, 6, 0) };
            txDesc.TextChanged += (s, _) => row.Item.Description = txDesc.Text;
            Grid.SetColumn(txDesc, 1);
            grid.Children.Add(txDesc);

            // An amount of zero or less shows as an empty box, so new items start blank.
            var txAmount = new TextBox { Text = item.Amount > 0 ? item.Amount.ToString("N2") : "", Padding = new Thickness(6, 4, 6, 4), Margin = new Thickness(0, 0, 6, 0), TextAlignment = TextAlignment.Right };
            // Text that does not parse keeps the previous amount, but the total is recalculated on
            // every keystroke either way.
            txAmount.TextChanged += (s, _) => { if (decimal.TryParse(txAmount.Text, out var v)) row.Item.Amount = v; RefreshTotal(); };
            Grid.SetColumn(txAmount, 2);
            grid.Children.Add(txAmount);

            var btnDel = new Button { Content = "✕", FontSize = 11, Foreground = System.Windows.Media.Brushes.DarkRed, Background = System.Windows.Media.Brushes.Transparent, BorderThickness = new Thickness(0), Cursor = System.Windows.Input.Cursors.Hand, Margin = new Thickness(0), Padding = new Thickness(0) };
            // A saved item is deleted from the database at once. The row is then taken out of the
            // panel and out of _rows, so later saves and the settlement no longer see it.
            btnDel.Click += (s, _) => { if (row.Item.Id > 0) _eosbRepo.Delete(row.Item.Id); EosbPanel.Children.Remove(grid); _rows.Remove(row); RefreshTotal(); };
            Grid.SetColumn(btnDel, 3);
            grid.Children.Add(btnDel);

            row.Grid = grid;
            _rows.Add(row);
            EosbPanel.Children.Add(grid);
        }

        private void RefreshTotal()
        {
            // An empty list shows 0.00.
            TxtTotal.Text = _rows.Sum(r => r.Item.Amount).ToString("N2");
        }

        // ── Save EOSB ─────────────────────────────────────────────────────────
        private void SaveEosb_Click(object sender, RoutedEventArgs e)
        {
            PersistEosb();
            MessageBox.Show("EOSB items saved successfully.", "Saved", MessageBoxButton.OK, MessageBoxImage.Information);
        }

        /// <summary>
        /// Uses Id 0 to mean "not yet stored". Storing the Id that Insert returns makes later saves
        /// update the item instead of inserting it again.
        /// </summary>
        private void PersistEosb()
        {
            foreach (var row in _rows)
            {
                var item = row.Item;
                if (item.Id == 0)
                    item.Id = _eosbRepo.Insert(item);
                else
                    _eosbRepo.Update(item);
            }
        }

        // ── Terminate ─────────────────────────────────────────────────────────
        private void Terminate_Click(object sender, RoutedEventArgs e)
        {
            var result = MessageBox.Show(
                $"Terminate {_employee.FullName}?\n\n" +
                $"Termination date: {_terminationDate:dd MMMM yyyy}\n\n" +
                "The employee will be marked inactive and all their records will be locked. This cannot be undone.",
                "Confirm Termination",
                MessageBoxButton.YesNo, MessageBoxImage.Warning);

            if (result != MessageBoxResult.Yes) return;

            // Items are saved before the employee is marked inactive, so every entered item is
            // stored along with the termination.
            PersistEosb();

            _employee.IsActive = false;
            _employee.TerminationDate = _terminationDate;
            _empRepo.Update(_employee);

            BtnServiceCert.IsEnabled = true;
            BtnTerminate.IsEnabled = false;

            MessageBox.Show($"{_employee.FullName} has been terminated.\nTermination date: {_terminationDate:dd MMMM yyyy}", "Terminated", MessageBoxButton.OK, MessageBoxImage.Information);
        }

        // ── Service Certificate ───────────────────────────────────────────────
        private void ServiceCert_Click(object sender, RoutedEventArgs e)
        {
            var dlg = new SaveFileDialog
            {
                Title = "Save Service Certificate",
                Filter = "PDF File|*.pdf",
                FileName = $"ServiceCertificate_{_employee.EmployeeCode}_{DateTime.Today:yyyyMMdd}.pdf"
            };
            // ShowDialog returns a nullable bool, so both a cancel (false) and no result (null)
            // stop here.
            if (dlg.ShowDialog() != true) return;
            try
            {
                // The file name defaults to the employee code plus today's date as yyyyMMdd.
                ServiceCertificateGenerator.Generate(dlg.FileName, _employee, _companyName);
                var open = MessageBox.Show("Certificate saved.\n\nOpen it now?", "Done", MessageBoxButton.YesNo, MessageBoxImage.Information);
                // UseShellExecute lets the operating system open the PDF with its associated
                // application.
                if (open == MessageBoxResult.Yes)
                    Process.Start(new ProcessStartInfo(dlg.FileName) { UseShellExecute = true });
            }
            catch (Exception ex)
            {
                MessageBox.Show($"Failed:\n{ex.Message}", "Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        // ── Final Settlement Statement ────────────────────────────────────────
        private void FinalSettlement_Click(object sender, RoutedEventArgs e)
        {
            // Items are saved before the file dialog opens, so they are stored even if the user
            // then cancels the save.
            PersistEosb();

            var dlg = new SaveFileDialog
            {
                Title = "Save Final Settlement Statement",
                Filter = "PDF File|*.pdf",
                FileName = $"FinalSettlement_{_employee.EmployeeCode}_{DateTime.Today:yyyyMMdd}.pdf"
            };
            if (dlg.ShowDialog() != true) return;
            try
            {
                // Allowances are read again from the repository, not from the profile text, and
                // passed to the generator along with the items in display order and the chosen
                // termination date.
                decimal allowances = _compRepo.GetTotalAllowances(_employee.Id);
                var items = _rows.Select(r => r.Item).ToList();
                FinalSettlementGenerator.Generate(dlg.FileName, _employee, items, allowances, _terminationDate, _companyName);
                var open = MessageBox.Show("Settlement saved.\n\nOpen it now?", "Done", MessageBoxButton.YesNo, MessageBoxImage.Information);
                if (open == MessageBoxResult.Yes)
                    Process.Start(new ProcessStartInfo(dlg.FileName) { UseShellExecute = true });
            }
            catch (Exception ex)
            {
                MessageBox.Show($"Failed:\n{ex.Message}", "Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        // ── Row wrapper ───────────────────────────────────────────────────────
        private class EosbRow
        {
            /// <summary>
            /// AddRow always sets this, which is why it is initialised with null!.
            /// </summary>
            public EosbItem Item { get; set; } = null!;
            /// <summary>
            /// The row's grid is stored here for reference. Deletion uses the grid captured in the
            /// handler instead.
            /// </summary>
            public Grid? Grid { get; set; }
        }
    }
}
