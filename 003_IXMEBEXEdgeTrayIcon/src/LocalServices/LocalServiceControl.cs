/*
 * Wraps a Windows service by name for status checks and start/stop, and treats a missing service
 * or an absent service manager as no service. The constructor resolves the service at once; if
 * that fails, Service stays null, Status reports null and CanStart reports false. Start and Stop
 * need a found service. Each issues its command and returns a task that waits off the calling
 * thread, for up to 30 seconds, for the target state.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.ServiceProcess;
using System.Threading.Tasks;

namespace IXMEBEX.Edge.TrayIcon.LocalServices
{
    public class LocalServiceControl
    {
        public LocalServiceControl(string serviceName)
        {
            try
            {
                Service = new ServiceController(serviceName);
                // Reading ServiceName makes the controller look up the service now, so a missing
                // one throws inside this try.
                var _ = Service.ServiceName; // Force initialization
            }
            catch (InvalidOperationException e) when (e.Message.Contains("was not found") || (e.InnerException as Win32Exception)?.NativeErrorCode == 1060) // ERROR_SERVICE_DOES_NOT_EXIST
            {
                Service = null;
            }
            catch (NotImplementedException) // no service manager here (Mono): no service installed
            {
                Service = null;
            }
        }

        protected ServiceController Service { get; }

        public ServiceControllerStatus? Status => Service?.Status;
        public bool CanStart => Service?.Status == ServiceControllerStatus.Stopped;

        public Task<bool> Start()
        {
            Service.Start();
            return WaitForStatusAsync(ServiceControllerStatus.Running);
        }

        public Task<bool> Stop()
        {
            Service.Stop();
            return WaitForStatusAsync(ServiceControllerStatus.Stopped);
        }

        private Task<bool> WaitForStatusAsync(ServiceControllerStatus desiredStatus)
        {
            return WaitForStatusAsync(desiredStatus, TimeSpan.FromSeconds(30));
        }

        private Task<bool> WaitForStatusAsync(ServiceControllerStatus desiredStatus, TimeSpan timeout)
        {
            return Task.Run(() =>
            {
                // True once the state is reached; false if the timeout passes first.
                try
                {
                    Service.WaitForStatus(desiredStatus, timeout);
                    return true;
                }
                catch (System.ServiceProcess.TimeoutException)
                {
                    return false;
                }
            });
        }
    }
}
