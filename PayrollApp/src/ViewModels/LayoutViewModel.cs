/*
 * Holds a layout height for bindings and notifies listeners when it changes; UpdateHeight passes a
 * screen height through the property setter so that notification fires.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace PayrollApp.ViewModels
{
    public class LayoutViewModel : INotifyPropertyChanged
    {
        private double _availableHeight;

        public double AvailableHeight
        {
            get => _availableHeight;
            set
            {
                // Exact double comparison: setting the same height again raises nothing, but NaN
                // never equals itself, so assigning NaN notifies every time.
                if (_availableHeight != value)
                {
                    _availableHeight = value;
                    OnPropertyChanged(nameof(AvailableHeight));
                }
            }
        }

        public void UpdateHeight(double screenHeight)
        {
            this.AvailableHeight = screenHeight;
        }

        public event PropertyChangedEventHandler? PropertyChanged;

        protected void OnPropertyChanged(string name)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }
    }
}
