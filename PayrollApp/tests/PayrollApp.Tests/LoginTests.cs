/*
 * Drives sign-in through the view model's command and checks the outcome in its error message, its
 * LoginSuccess event and the static AppSession. Each test reads TestDatabase.ConnectionString
 * first so the database is ready, and Dispose clears the signed-in user.
 */
using System;
using PayrollApp.Data;
using PayrollApp.Models;
using PayrollApp.ViewModels;
using Xunit;

namespace PayrollApp.Tests
{
    /// <summary>
    /// Sign-in through LoginViewModel.LoginCommand, as the sign-in pages run it, against the
    /// database Initialize made (it seeds the active Admin admin/admin).
    /// </summary>
    public class LoginTests : IDisposable
    {
        public LoginTests() => _ = TestDatabase.ConnectionString;

        /// <summary>
        /// xUnit calls Dispose after each test, and AppSession is static, so without this a
        /// successful sign-in would leave CurrentUser set for later tests.
        /// </summary>
        public void Dispose() => AppSession.CurrentUser = null;

        private static bool SignIn(LoginViewModel vm)
        {
            // Relies on Execute finishing synchronously: the flag is read straight after, so a
            // success raised later would be missed.
            bool raised = false;
            vm.LoginSuccess += () => raised = true;
            vm.LoginCommand.Execute(null);
            return raised;
        }

        [Fact]
        public void RightPassword_SignsInTheAdmin()
        {
            var vm = new LoginViewModel { Username = "admin", PasswordClear = "admin" };

            Assert.True(SignIn(vm));
            Assert.Null(vm.ErrorMessage);
            Assert.Equal("admin", AppSession.CurrentUser?.Username);
            Assert.True(AppSession.IsAdmin);
            Assert.NotNull(AppSession.Settings);
        }

        [Fact]
        public void WrongPassword_IsRefused()
        {
            var vm = new LoginViewModel { Username = "admin", PasswordClear = "wrong" };

            Assert.False(SignIn(vm));
            Assert.Equal("Invalid username or password.", vm.ErrorMessage);
            Assert.Null(AppSession.CurrentUser);
        }

        [Fact]
        public void Passwords_AreSalted_AndHashesSavedBeforeSaltingStillSignIn()
        {
            // Each hash carries its own salt, so hashing the same password twice gives different
            // strings.
            Assert.NotEqual(LoginViewModel.HashPassword("secret"), LoginViewModel.HashPassword("secret"));

            // One SHA-256 pass of "secret" in hex, as passwords were saved before salting.
            string user = "legacy" + Guid.NewGuid().ToString("N")[..8];
            // A unique user name avoids clashing with users from earlier runs. The stored hash has
            // no salt, and sign-in must still match it, case-sensitively.
            new EmployeeRepository().Insert(new Employee { EmployeeCode = user, FullName = "Legacy User", Username = user,
                PasswordHash = "2bb1b87d13acad6621975845e70f331de99e587ba9d7a8235e210fccde5a0411" });

            Assert.True(SignIn(new LoginViewModel { Username = user, PasswordClear = "secret" }));
            Assert.False(SignIn(new LoginViewModel { Username = user, PasswordClear = "Secret" }));
        }

        [Fact]
        public void EmptyUserName_AsksForBothFields()
        {
            var vm = new LoginViewModel { Username = "", PasswordClear = "admin" };

            Assert.False(SignIn(vm));
            Assert.Equal("Please enter username and password.", vm.ErrorMessage);
            Assert.Null(AppSession.CurrentUser);
        }
    }
}
