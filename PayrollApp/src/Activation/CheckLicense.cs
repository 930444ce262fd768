namespace PayrollApp.Activation
{
    /// <summary>
    /// The licence check. The program stays unactivated until the licence server accepts a key
    /// typed on ActivatePage; nothing else sets isActivated.
    /// </summary>
    public static class CheckLicense
    {
        public static bool isActivated { get; internal set; }

        /// <summary>Shows the activation window while the program is not activated.</summary>
        public static void Run()
        {
            if (!isActivated)
                new ActivationWindow().ShowDialog();
        }
    }
}
