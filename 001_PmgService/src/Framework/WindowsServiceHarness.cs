using System;
using System.ServiceProcess;

namespace Pmg.Service.Framework
{
    /// <summary>
    /// The ServiceBase that a service manager (the Windows SCM, or mono-service) runs. It takes its
    /// name and accepted commands from the WindowsServiceAttribute and forwards each command to the
    /// IWindowsService.
    /// </summary>
    public class WindowsServiceHarness : ServiceBase
    {
        public IWindowsService ServiceImplementation { get; private set; }

        public WindowsServiceHarness(IWindowsService serviceImplementation)
        {
            if (serviceImplementation == null)
                throw new ArgumentNullException("serviceImplementation");
            ServiceImplementation = serviceImplementation;

            WindowsServiceAttribute attribute = ServiceHelper.GetAttribute<WindowsServiceAttribute>(serviceImplementation.GetType());
            if (attribute == null)
                throw new ArgumentException("IWindowsService implementation must be decorated with a WindowsServiceAttribute.");

            ServiceName = attribute.Name;
            EventLog.Source = attribute.EventLogSource;
            CanStop = attribute.CanStop;
            CanPauseAndContinue = attribute.CanPauseAndContinue;
            CanShutdown = attribute.CanShutdown;
            // The service writes its own event log entries.
            AutoLog = false;
        }

        protected override void OnStart(string[] args) { ServiceImplementation.OnStart(args); }
        protected override void OnStop() { ServiceImplementation.OnStop(); }
        protected override void OnPause() { ServiceImplementation.OnPause(); }
        protected override void OnContinue() { ServiceImplementation.OnContinue(); }
        protected override void OnShutdown() { ServiceImplementation.OnShutdown(); }
        protected override void OnCustomCommand(int command) { ServiceImplementation.OnCustomCommand(command); }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
                ServiceImplementation.Dispose();
            base.Dispose(disposing);
        }
    }
}
