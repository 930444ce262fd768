using PayrollApp.Models;

namespace PayrollApp
{
    /// <summary>
    /// The logged-in user and the loaded settings. The role flags are read from CurrentUser each
    /// time, so they are all false once the user logs out.
    /// </summary>
    public static class AppSession
    {
        public static AppSettings Settings    { get; set; }
        public static Employee    CurrentUser { get; set; }

        public static bool IsAdmin             => CurrentUser?.Role == UserRole.Admin;
        public static bool IsTimekeeper        => CurrentUser?.Role == UserRole.Timekeeper;
        public static bool IsAdminOrTimekeeper => IsAdmin || IsTimekeeper;
        public static bool IsEmployee          => CurrentUser?.Role == UserRole.Employee;
    }
}
