/*
 * Only loads the control's XAML layout; no behaviour added here.
 */
using System.Windows.Controls;

namespace PayrollApp.Views
{
    public partial class LeaveView : UserControl
    {
        public LeaveView()
        {
            InitializeComponent();
        }
    }
}
