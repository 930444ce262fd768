/*
 * Gives a view model a single parameterless OnActivated hook that callers can invoke.
 */
namespace PayrollApp.ViewModels;

public interface IActivatable { void OnActivated(); }
