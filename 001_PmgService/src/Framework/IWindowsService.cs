using System;
using System.ServiceProcess;

namespace Pmg.Service.Framework
{
    /// <summary>
    /// Defines an interface for actions on service. This is a straight copy from ServiceBase to avoid inheritance from ServiceBase
    /// </summary>
    public interface IWindowsService: IDisposable
    {
        /// <summary>
        /// When implemented in a derived class, executes when a Start command is sent to the service by the Service Control Manager (SCM) or when the operating system starts (for a service that starts automatically). Specifies actions to take when the service starts.
        /// </summary>
        /// <param name="args">Data passed by the start command.</param>
        void OnStart(string[] args);
        /// <summary>
        /// Executes when a STOP command is sent to the service.
        /// </summary>
        void OnStop();
        /// <summary>
        /// Executes when a PAUSE command is sent to the service.
        /// </summary>
        void OnPause();
        /// <summary>
        /// Executes when a CONTINUE command is sent to the service.
        /// </summary>
        void OnContinue();
        /// <summary>
        /// Executes when the system is shutting down.
        /// </summary>
        void OnShutdown();
        /// <summary>
        /// Executes when a custom command is sent to the service, for which you can define appropriate actions. 
        /// </summary>
        /// <param name="command">The command sent to the service. </param>
        void OnCustomCommand(int command);
    }
}
