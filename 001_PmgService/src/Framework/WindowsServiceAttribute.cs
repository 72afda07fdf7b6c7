using System;
using System.ServiceProcess;

namespace Pmg.Service.Framework
{
    /// <summary>
    /// The registration data of a service class: its name and the commands it accepts. Read by the
    /// console harness and by WindowsServiceHarness.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = false, Inherited = true)]
    public class WindowsServiceAttribute : Attribute
    {
        public WindowsServiceAttribute(string name)
        {
            Name = name;
            DisplayName = name;
            Description = name;
            EventLogSource = name;
            StartMode = ServiceStartMode.Manual;
        }

        public string Name { get; private set; }
        public string DisplayName { get; set; }
        public string Description { get; set; }
        public string EventLogSource { get; set; }
        public ServiceStartMode StartMode { get; set; }
        public bool CanStop { get; set; }
        public bool CanPauseAndContinue { get; set; }
        public bool CanShutdown { get; set; }
    }
}
