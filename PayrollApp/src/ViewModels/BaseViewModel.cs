/*
 * An abstract base for view models that raises property-change notifications; derived setters call
 * SetField, which stores a new value and notifies bindings only when it differs.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace PayrollApp.ViewModels
{
    // ══════════════════════════════════════════════════════════════════════════
    //  BASE VIEWMODEL
    // ══════════════════════════════════════════════════════════════════════════
    public abstract class BaseViewModel : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler? PropertyChanged;
        protected void OnPropertyChanged([CallerMemberName] string? name = null)
            => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        protected bool SetField<T>(ref T field, T value, [CallerMemberName] string? name = null)
        {
            // Compares with the type's default equality, so assigning an equal value returns false
            // and raises no event.
            if (EqualityComparer<T>.Default.Equals(field, value)) return false;
            field = value; OnPropertyChanged(name); return true;
        }
    }
}
