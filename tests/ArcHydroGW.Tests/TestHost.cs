namespace ArcHydroGW.Tests
{
    /// <summary>One host for the whole test run, as the desktop program holds one application.
    /// Dialogs are closed as they open.</summary>
    internal static class TestHost
    {
        internal static readonly ArcMapHost.Host Host = Start();

        static ArcMapHost.Host Start()
        {
            ArcMapHost.Dialogs.CloseAfter = 0;
            return new ArcMapHost.Host();
        }
    }
}
