using System;
using System.Linq;
using System.ServiceProcess;
using Pmg.Service.Framework;

namespace Pmg.Service
{
    /// <summary>
    /// Started by a service manager (the Windows SCM, or mono-service), the program runs CServiceHost
    /// through WindowsServiceHarness. Started with /console (or from an interactive session on
    /// Windows), it runs CServiceHost in the console harness.
    /// </summary>
    public static class Program
    {
        public const string SWITCH_Console = "/console";

        /// <summary>
        /// True while the service runs in the console harness, where its messages go to the console.
        /// Environment.UserInteractive alone cannot tell it: it is always false under Mono.
        /// </summary>
        public static bool PRunningInConsole { get; private set; }

        public static void Main(string[] args)
        {
            bool fConsole = args.Any(arg => string.Equals(arg, SWITCH_Console, StringComparison.OrdinalIgnoreCase));
            string[] serviceArgs = args.Where(arg => !string.Equals(arg, SWITCH_Console, StringComparison.OrdinalIgnoreCase)).ToArray();

            using (CServiceHost serviceHost = new CServiceHost())
            {
                if (fConsole || Environment.UserInteractive)
                {
                    PRunningInConsole = true;
                    ConsoleHarness.Run(serviceArgs, serviceHost);
                    PRunningInConsole = false;
                }
                else
                {
                    ServiceBase.Run(new WindowsServiceHarness(serviceHost));
                }
            }
        }

        /// <summary>
        /// Called when the configuration or the licence cannot be read: the service cannot go on. In
        /// the console it waits for Enter so that the messages can be read, then the process ends;
        /// under a service manager the process ends at once, which stops the service.
        /// </summary>
        public static void WaitOnConsoleOrStopService()
        {
            if (PRunningInConsole)
            {
                ConsoleHarness.WriteToConsole(ConsoleColor.Red, "The service cannot start or go on. Press Enter to end.");
                Console.ReadLine();
            }
            Environment.Exit(1);
        }
    }
}
