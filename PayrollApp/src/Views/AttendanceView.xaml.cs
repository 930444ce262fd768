/*
 * Only loads the control's XAML layout; no logic of its own.
 */
using System.Windows.Controls;

namespace PayrollApp.Views
{
    public partial class AttendanceView : UserControl
    {
        public AttendanceView()
        {
            InitializeComponent();
        }
    }
}
