/*
 * Edits one employee's allowance and deduction rows through CompensationRepository. The form
 * fields feed ReadForm, each action writes through the repository, and Reload then re-reads the
 * list from the database and recomputes both totals. Picking a grid row copies it into the form
 * and enables Update and Delete. Changing the type rebuilds the category list, and the category
 * decides whether the custom-name box can be edited.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using PayrollApp.Data;
using PayrollApp.Models;

namespace PayrollApp.Views
{
    /// <summary>
    /// Lists one employee's allowances and deductions; Add, Update and Delete write to the
    /// database at once, so the caller only re-reads the totals after the dialog closes.
    /// </summary>
    public partial class CompensationsDialog : Window
    {
        private readonly Employee _employee;
        private readonly CompensationRepository _repo;

        public CompensationsDialog(Employee employee, CompensationRepository repo)
        {
            _employee = employee;
            _repo     = repo;
            InitializeComponent();

            // Header text shows the code and full name of the employee whose rows are listed.
            TxtEmployee.Text       = $"{employee.EmployeeCode} – {employee.FullName}";
            TypeCombo.ItemsSource  = Enum.GetValues(typeof(CompensationType));
            TypeCombo.SelectedItem = CompensationType.Allowance;
            Reload();
        }

        // ── List ──────────────────────────────────────────────────────────────
        private void Reload()
        {
            // The list and totals always come from stored rows, never from the bound list. For
            // example, allowances of 100.25 and 50 show "Allowances: 150.25".
            var list = _repo.GetByEmployee(_employee.Id);
            CompGrid.ItemsSource = list;
            TxtTotals.Text   = $"Allowances: {list.Where(c => c.Type == CompensationType.Allowance).Sum(c => c.Amount):N2}   " +
                               $"Deductions: {list.Where(c => c.Type == CompensationType.Deduction).Sum(c => c.Amount):N2}";
        }

        private void CompGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            var sel = CompGrid.SelectedItem as EmployeeCompensation;
            // Both buttons follow the selection; with no row selected the form keeps its last
            // contents.
            BtnUpdate.IsEnabled = BtnDelete.IsEnabled = sel != null;
            if (sel == null) return;
            // The type is set first so that the category list is rebuilt to hold this row's
            // category before that category is selected.
            TypeCombo.SelectedItem      = sel.Type;
            CategoryCombo.SelectedValue = sel.Category;
            TxtCustomName.Text          = sel.CustomName ?? "";
            TxtAmount.Text              = sel.Amount.ToString("0.00");
        }

        // ── Form ──────────────────────────────────────────────────────────────
        // Categories 0–9 are allowances and 10+ deductions (see the enum); Other fits both.
        private void Type_Changed(object sender, SelectionChangedEventArgs e)
        {
            // False for Deduction and also when nothing is selected.
            bool allowance = TypeCombo.SelectedItem is CompensationType.Allowance;
            // Each category is wrapped in an EmployeeCompensation so the combo can show it. For
            // Deduction, a category worth 3 is dropped (3 < 10 is true, allowance is false), while
            // one worth 12 is kept; Other passes either way.
            CategoryCombo.ItemsSource = Enum.GetValues(typeof(CompensationCategory)).Cast<CompensationCategory>()
                .Where(c => c == CompensationCategory.Other || ((int)c < 10) == allowance)
                .Select(c => new EmployeeCompensation { Category = c }).ToList();
            // Every type change resets the category to the first one in the filtered list.
            CategoryCombo.SelectedIndex = 0;
        }

        /// <summary>
        /// Only Other allows a custom name; ReadForm also stores an empty name for every other
        /// category.
        /// </summary>
        private void Category_Changed(object sender, SelectionChangedEventArgs e)
            => TxtCustomName.IsEnabled = CategoryCombo.SelectedValue is CompensationCategory.Other;

        /// <summary>Copies the form into c; false (with a message) when the amount is not a number.</summary>
        private bool ReadForm(EmployeeCompensation c)
        {
            // An empty or non-numeric box fails, and no field of c is touched. Negative values
            // parse and pass.
            if (!decimal.TryParse(TxtAmount.Text, out var amount))
            {
                MessageBox.Show("Enter a valid amount.", "Validation", MessageBoxButton.OK, MessageBoxImage.Warning);
                return false;
            }
            // The fields are written into c itself, so on Update the selected grid object changes
            // before the save.
            c.EmployeeId = _employee.Id;
            c.Type       = (CompensationType)TypeCombo.SelectedItem;
            c.Category   = (CompensationCategory)CategoryCombo.SelectedValue;
            // Stores an empty string rather than null for non-Other categories.
            c.CustomName = c.Category == CompensationCategory.Other ? TxtCustomName.Text.Trim() : "";
            c.Amount     = amount;
            return true;
        }

        // ── Actions ───────────────────────────────────────────────────────────
        private void Add_Click(object sender, RoutedEventArgs e)
        {
            var c = new EmployeeCompensation();
            if (!ReadForm(c)) return;
            // Insert returns the new row's id.
            c.Id = _repo.Insert(c);
            Reload();
        }

        private void Update_Click(object sender, RoutedEventArgs e)
        {
            // A failed parse returns before the repository is called, so the stored row stays as
            // it was.
            if (CompGrid.SelectedItem is not EmployeeCompensation c || !ReadForm(c)) return;
            _repo.Update(c);
            Reload();
        }

        private void Delete_Click(object sender, RoutedEventArgs e)
        {
            if (CompGrid.SelectedItem is not EmployeeCompensation c) return;
            // Asks for confirmation with the row's lower-cased type label, its category label and
            // its amount; any answer but Yes leaves the row.
            if (MessageBox.Show($"Delete {c.TypeLabel.ToLower()} \"{c.CategoryLabel}\" ({c.Amount:N2})?", "Confirm Delete",
                    MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes) return;
            _repo.Delete(c.Id);
            Reload();
        }

        private void Close_Click(object sender, RoutedEventArgs e) => Close();
    }
}
