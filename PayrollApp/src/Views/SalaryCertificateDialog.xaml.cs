/*
 * Builds a live preview of a salary certificate for one employee and lets admins edit the
 * certificate's layout template and export it as a PDF. The template loaded from the repository
 * becomes the DataContext, and the alignment, size and logo handlers write straight into that
 * object. RefreshPreview then copies the template's text and styling, plus the basic salary and
 * allowances, into the preview controls. Save and Download persist the template through the
 * repository, Download also hands it to SalaryCertificateGenerator, and removing the logo is
 * persisted at once.
 */
using Microsoft.Win32;
using PayrollApp.Data;
using PayrollApp.Models;
using PayrollApp.Reports;
using PayrollApp.ViewModels;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;

namespace PayrollApp.Views
{
    public partial class SalaryCertificateDialog : Window
    {
        private readonly Employee _employee;
        private readonly SalaryCertificateRepository _repo;
        private readonly CompensationRepository _compRepo;
        /// <summary>
        /// Loaded once in the constructor and never reloaded, so compensation changes made
        /// elsewhere while the dialog is open do not show in the preview or the PDF.
        /// </summary>
        private readonly List<EmployeeCompensation> _compensations;
        private readonly string _companyName;

        /// <summary>
        /// Null whenever DataContext is not a SalaryCertificateTemplate, which includes the time
        /// before the constructor assigns it, so every handler checks for null first.
        /// </summary>
        private SalaryCertificateTemplate? Template { get => DataContext as SalaryCertificateTemplate; }
        /// <summary>
        /// Reads the session flag on each access rather than capturing it when the dialog is built.
        /// </summary>
        public bool IsAdmin => AppSession.IsAdmin;

        public SalaryCertificateDialog(Employee employee, SalaryCertificateRepository repo,
                                       CompensationRepository compRepo, string companyName, EmployeeRepository? empRepo = null)
        {
            // If no employee passed, pull fresh from DB using logged-in user's id
            if (employee == null && AppSession.CurrentUser != null && empRepo != null)
                employee = empRepo.GetById(AppSession.CurrentUser.Id);

            // Can still be null when no employee was passed and no repository or session user was
            // given. RefreshPreview skips that case, and Download reports it as a failed certificate.
            _employee = employee!;
            _repo = repo;
            _compRepo = compRepo;
            _companyName = companyName;

            InitializeComponent();
            // Sizes the window to 90% of the usable screen height, so a 1040-pixel work area gives
            // a height of 936.
            this.Height = SystemParameters.WorkArea.Height * 0.9;

            // Must run before SyncCombosToTemplate and RefreshPreview, because both read Template
            // from DataContext.
            DataContext = _repo.Load();
            // An empty list keeps later enumerations of the compensations valid when there is no
            // employee.
            _compensations = _employee != null
                ? _compRepo.GetByEmployee(_employee.Id)
                : new List<EmployeeCompensation>();

            // Only the tab is hidden; the template handlers stay in place but cannot be reached
            // through it.
            if (!AppSession.IsAdmin)
                BuilderTab.Visibility = Visibility.Collapsed;

            SyncCombosToTemplate();
            RefreshPreview();
        }

        // ── Sync combo boxes to loaded template values ─────────────────────────
        private void SyncCombosToTemplate()
        {
            var t = Template;
            if (t == null) return;

            // Sizes are matched as text against each item's content, so a TitleFontSize of 18
            // selects an item showing "18". A value with no matching item leaves the combo's
            // current selection unchanged.
            SelectComboItem(TitleSizeCombo, t.TitleFontSize.ToString());
            SelectComboItem(IntroSizeCombo, t.IntroFontSize.ToString());
            SelectComboItem(TableHeadSizeCombo, t.TableHeadingSize.ToString());
            SelectComboItem(ConcSizeCombo, t.ConclusionFontSize.ToString());
            SelectComboItem(FooterSizeCombo, t.FooterFontSize.ToString());
            SelectComboItem(DateAlignCombo, t.DateAlignment);

            // A stored path whose file no longer exists is kept in the template, but no preview is
            // loaded for it.
            if (!string.IsNullOrWhiteSpace(t.LogoPath) && File.Exists(t.LogoPath))
                LoadLogoPreview(t.LogoPath);
        }

        /// <summary>
        /// Selects the first item whose content text equals the value. The foreach casts every
        /// entry to ComboBoxItem, so an item of any other type would throw.
        /// </summary>
        private static void SelectComboItem(ComboBox combo, string value)
        {
            foreach (ComboBoxItem item in combo.Items)
            {
                if (item.Content?.ToString() == value)
                {
                    combo.SelectedItem = item;
                    return;
                }
            }
        }

        // ── Alignment — writes directly to template ────────────────────────────
        private void Align_Click(object sender, RoutedEventArgs e)
        {
            if (sender is not Button btn) return;
            var tag = btn.Tag as string;
            if (tag == null) return;

            // Tags take the form "Target|Alignment", so "TitleText|Center" sets TitleAlignment to
            // "Center". A malformed tag or an unknown target changes nothing, and the preview is
            // not refreshed here.
            var parts = tag.Split('|');
            if (parts.Length != 2 || Template == null) return;

            string target = parts[0];
            string align = parts[1];

            switch (target)
            {
                case "TitleText": Template.TitleAlignment = align; break;
                case "IntroText": Template.IntroAlignment = align; break;
                case "ConclusionText": Template.ConclusionAlignment = align; break;
                case "FooterText": Template.FooterAlignment = align; break;
            }
        }

        // ── Size combos — push directly to template ────────────────────────────
        private void TitleSize_Changed(object sender, SelectionChangedEventArgs e)
        {
            // Item content must parse as an int; a non-numeric item leaves the size unchanged. The
            // same rule holds for the other size handlers below.
            if (Template == null) return;
            if (TitleSizeCombo.SelectedItem is ComboBoxItem item &&
                int.TryParse(item.Content?.ToString(), out int sz))
                Template.TitleFontSize = sz;
        }

        private void IntroSize_Changed(object sender, SelectionChangedEventArgs e)
        {
            if (Template == null) return;
            if (IntroSizeCombo.SelectedItem is ComboBoxItem item &&
                int.TryParse(item.Content?.ToString(), out int sz))
                Template.IntroFontSize = sz;
        }

        private void TableHeadSize_Changed(object sender, SelectionChangedEventArgs e)
        {
            if (Template == null) return;
            if (TableHeadSizeCombo.SelectedItem is ComboBoxItem item &&
                int.TryParse(item.Content?.ToString(), out int sz))
                Template.TableHeadingSize = sz;
        }

        private void ConcSize_Changed(object sender, SelectionChangedEventArgs e)
        {
            if (Template == null) return;
            if (ConcSizeCombo.SelectedItem is ComboBoxItem item &&
                int.TryParse(item.Content?.ToString(), out int sz))
                Template.ConclusionFontSize = sz;
        }

        private void FooterSize_Changed(object sender, SelectionChangedEventArgs e)
        {
            if (Template == null) return;
            if (FooterSizeCombo.SelectedItem is ComboBoxItem item &&
                int.TryParse(item.Content?.ToString(), out int sz))
                Template.FooterFontSize = sz;
        }

        private void DateAlign_Changed(object sender, SelectionChangedEventArgs e)
        {
            if (Template == null) return;
            // Item content that is null falls back to "Right".
            if (DateAlignCombo.SelectedItem is ComboBoxItem item)
                Template.DateAlignment = item.Content?.ToString() ?? "Right";
        }

        // ── Logo ───────────────────────────────────────────────────────────────
        private void BrowseLogo_Click(object sender, RoutedEventArgs e)
        {
            var dlg = new OpenFileDialog
            {
                Title = "Select Logo Image",
                Filter = "Image Files|*.png;*.jpg;*.jpeg;*.bmp;*.gif"
            };
            if (dlg.ShowDialog() != true) return;

            // The path is only changed in memory and is persisted by Save, Download or nothing;
            // the text box and preview update even when there is no template.
            if (Template != null) Template.LogoPath = dlg.FileName;
            LogoPathBox.Text = dlg.FileName;
            LoadLogoPreview(dlg.FileName);
            DeleteLogo.Visibility = Visibility.Visible;
        }

        private void LoadLogoPreview(string path)
        {
            try
            {
                var bmp = new BitmapImage();
                bmp.BeginInit();
                bmp.UriSource = new Uri(path, UriKind.Absolute);
                // Decodes the image at a height of 60 pixels, and the width scales in proportion.
                bmp.DecodePixelHeight = 60;
                // OnLoad reads the whole file at EndInit, so the image file is not kept open
                // afterwards.
                bmp.CacheOption = BitmapCacheOption.OnLoad;
                bmp.EndInit();
                LogoPreview.Source = bmp;
            }
            catch
            {
                // Any load failure clears the preview. An empty path makes the Uri constructor
                // throw, and DeleteLogo_Click relies on that to blank the image.
                LogoPreview.Source = null;
            }
        }



        // ── Save ───────────────────────────────────────────────────────────────
        private void SaveTemplate_Click(object sender, RoutedEventArgs e)
        {
            if (Template == null) return;
            try
            {
                _repo.Save(Template);
                // Refreshing after the save makes the preview show all pending edits, including
                // the alignment changes, which are not refreshed when made.
                RefreshPreview();
                HandyControl.Controls.MessageBox.Show("Template saved successfully.", "Saved",
                    MessageBoxButton.OK, MessageBoxImage.Information);
            }
            catch (Exception ex)
            {
                HandyControl.Controls.MessageBox.Show("Failed to save template:\n" + ex.Message, "Error",
                    MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        // ── Preview refresh ────────────────────────────────────────────────────
        private void RefreshPreview()
        {
            var t = Template;
            var emp = _employee;
            if (t == null || emp == null) return;

            // Only Allowance entries count; compensations of any other type are left out of both
            // the rows and the total.
            var allowances = _compensations.Where(c => c.Type == CompensationType.Allowance).ToList();
            // For example, a salary of 5000 plus allowances of 750 and 250 gives 6000, shown with
            // "N2" as "6,000.00" in a culture that uses a comma to group thousands.
            decimal total = emp.MonthlySalary + allowances.Sum(a => a.Amount);

            EmpNameRun.Text = emp.FullName;
            EmpCodeRun.Text = emp.EmployeeCode;
            TotalPkgRun.Text = total.ToString("N2");

            PreviewTitle.Text = t.TitleText;
            PreviewTitle.FontSize = t.TitleFontSize;
            PreviewTitle.FontWeight = t.TitleBold ? FontWeights.Bold : FontWeights.Normal;
            PreviewTitle.HorizontalAlignment = AlignmentOf(t.TitleAlignment);

            // The date is always today's, formatted as a two-digit day, the full month name and
            // the year in the current culture.
            PreviewDate.Text = $"{t.DateLabel} {DateTime.Today:dd MMMM yyyy}";
            PreviewDate.HorizontalAlignment = AlignmentOf(t.DateAlignment);

            PreviewIntro.Text = t.IntroText;
            PreviewIntro.FontSize = t.IntroFontSize;
            PreviewIntro.FontWeight = t.IntroBold ? FontWeights.Bold : FontWeights.Normal;
            PreviewIntro.HorizontalAlignment = AlignmentOf(t.IntroAlignment);

            PreviewTableHead.Text = t.TableHeading;
            PreviewTableHead.FontSize = t.TableHeadingSize;
            PreviewTableHead.FontWeight = t.TableHeadingBold ? FontWeights.Bold : FontWeights.Normal;

            // Row order is the basic salary first, then each allowance in the order stored, then
            // the total.
            var rows = new List<SalaryRow?>
            {
                new() { Label = "Basic Salary", Amount = emp.MonthlySalary.ToString("N2") }
            };
            foreach (var a in allowances)
                rows.Add(new SalaryRow { Label = a.CategoryLabel, Amount = a.Amount.ToString("N2") });
            rows.Add(new SalaryRow { Label = "TOTAL MONTHLY PACKAGE", Amount = total.ToString("N2") });
            SalaryItems.ItemsSource = rows;

            PreviewConclusion.Text = t.ConclusionText;
            PreviewConclusion.FontSize = t.ConclusionFontSize;
            PreviewConclusion.FontWeight = t.ConclusionBold ? FontWeights.Bold : FontWeights.Normal;
            PreviewConclusion.HorizontalAlignment = AlignmentOf(t.ConclusionAlignment);
        }

        /// <summary>
        /// Matching ignores case, so "Center" and "center" are the same. Null and any unrecognised
        /// value, such as "Justify", fall back to Left.
        /// </summary>
        private static HorizontalAlignment AlignmentOf(string? align) =>
            align?.ToLower() switch
            {
                "center" => HorizontalAlignment.Center,
                "right" => HorizontalAlignment.Right,
                _ => HorizontalAlignment.Left
            };

        // ── Download ───────────────────────────────────────────────────────────
        private void Download_Click(object sender, RoutedEventArgs e)
        {
            // The PDF is built from the current template in memory, so unsaved edits appear in it.
            // Saving first makes the stored layout match what was exported, for admins only. A
            // save failure is shown, and nothing is exported.
            try
            {
                // Non-admins never save; their download uses the template as loaded.
                if (AppSession.IsAdmin && Template != null)
                    _repo.Save(Template);
            }
            catch (Exception ex)
            {
                HandyControl.Controls.MessageBox.Show("Failed to save template:\n" + ex.Message, "Error",
                    MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }

            // For example, a name of "First Last" gives "SalaryCertificate_First_Last_" followed
            // by today's date as yyyyMMdd. A missing employee or name gives "Employee" instead.
            string safeName = _employee?.FullName?.Replace(" ", "_") ?? "Employee";

            var dlg = new SaveFileDialog
            {
                Title = "Save Salary Certificate",
                Filter = "PDF File|*.pdf",
                FileName = $"SalaryCertificate_{safeName}_{DateTime.Today:yyyyMMdd}.pdf"
            };
            // Cancelling here does not undo the template save done above.
            if (dlg.ShowDialog() != true) return;

            try
            {
                SalaryCertificateGenerator.Generate(
                    dlg.FileName, _employee, Template ?? new SalaryCertificateTemplate(),
                    _compensations, _companyName);

                if (HandyControl.Controls.MessageBox.Show("Certificate saved. Open it now?", "Downloaded",
                        MessageBoxButton.YesNo, MessageBoxImage.Information) == MessageBoxResult.Yes)
                    Process.Start(new ProcessStartInfo(dlg.FileName) { UseShellExecute = true });
            }
            catch (Exception ex)
            {
                HandyControl.Controls.MessageBox.Show("Failed to generate certificate:\n" + ex.Message, "Error",
                    MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        // ── Delete Logo Handler ───────────────────────────────────────────────────
        private void DeleteLogo_Click(object sender, RoutedEventArgs e)
        {
            if (Template != null)
            {
                // Removing the logo is saved at once, unlike other edits, which wait for Save or
                // Download. A failed save puts the path back and leaves the logo shown.
                string oldPath = Template.LogoPath;
                Template.LogoPath = "";
                try
                {
                    _repo.Save(Template);
                }
                catch (Exception ex)
                {
                    Template.LogoPath = oldPath;
                    HandyControl.Controls.MessageBox.Show("Failed to remove the logo:\n" + ex.Message, "Error",
                        MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }
                DeleteLogo.Visibility = Visibility.Collapsed;
                LogoPathBox.Text = string.Empty;
                // Passing an empty path makes LoadLogoPreview fail inside its try block, which
                // clears the image.
                LoadLogoPreview(string.Empty);
                RefreshPreview();
            }
        }

        private void Close_Click(object sender, RoutedEventArgs e) => Close();

        // ── Inner model ────────────────────────────────────────────────────────
        private class SalaryRow
        {
            /// <summary>
            /// Amount holds text already formatted with "N2", so the row template displays it
            /// without any further conversion.
            /// </summary>
            public string? Label { get; set; }
            public string? Amount { get; set; }
        }
    }
}
