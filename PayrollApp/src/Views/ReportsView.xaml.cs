using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace PayrollApp.Views
{
    public partial class ReportsView : UserControl
    {
        public ReportsView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Report columns are named for people ("Worked (h)", authority names with dots), which a
        /// binding path would parse; binding through the column's descriptor takes the name as is.
        /// </summary>
        private void ReportGrid_AutoGeneratingColumn(object sender, DataGridAutoGeneratingColumnEventArgs e)
        {
            if (e.Column is DataGridBoundColumn col && e.PropertyDescriptor is PropertyDescriptor pd)
                col.Binding = new Binding { Path = new PropertyPath("(0)", pd), Mode = BindingMode.OneWay };
        }
    }
}
