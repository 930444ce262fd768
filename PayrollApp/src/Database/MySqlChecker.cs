/*
 * Detects MySQL by scanning the Windows services for a name that contains "mysql" in any letter
 * case; the running check also requires that service's status to be Running.
 */
using System.Linq;
using System.ServiceProcess;

namespace PayrollApp.Database
{
    public static class MySqlChecker
    {
        public static bool IsMySqlInstalled()
        {
            return ServiceController.GetServices()
                .Any(s => s.ServiceName.ToLower().Contains("mysql"));
        }

        public static bool IsMySqlRunning()
        {
            return ServiceController.GetServices()
                .Any(s => s.ServiceName.ToLower().Contains("mysql")
                     && s.Status == ServiceControllerStatus.Running);
        }
    }
}
