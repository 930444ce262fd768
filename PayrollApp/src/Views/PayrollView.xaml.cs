/*
 * Only loads the control's XAML layout; it holds no logic itself.
 */
using System.Windows.Controls;

namespace PayrollApp.Views
{
    public partial class PayrollView : UserControl
    {
        public PayrollView()
        {
            InitializeComponent();
        }
    }
}
