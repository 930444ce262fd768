using System;
using PayrollApp.Data;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace PayrollApp.Tests
{
    /// <summary>
    /// One fresh database per test run, made by the program's own DatabaseManager.Initialize on
    /// the server that PAYROLL_TEST_CS names (server, port, user and password; no database).
    /// </summary>
    public static class TestDatabase
    {
        private static readonly Lazy<string> _connectionString = new(() =>
        {
            string server = Environment.GetEnvironmentVariable("PAYROLL_TEST_CS")
                            ?? "Server=127.0.0.1;Port=3306;Uid=payroll;Pwd=payroll";
            string cs = $"{server.TrimEnd(';')};Database=payroll_test_{DateTime.Now:yyMMddHHmmss}_{Guid.NewGuid().ToString("N")[..8]}";
            DatabaseManager.Initialize(cs);
            return cs;
        });

        /// <summary>Initializes the run's database on first use and returns its connection string.</summary>
        public static string ConnectionString => _connectionString.Value;
    }
}
