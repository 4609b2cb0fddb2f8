/*
 * Reads a Windows service's state through WMI, either once on demand or continuously through
 * modification events. Query runs a Win32_Service select on a worker thread and maps the matching
 * row into a ServiceStatus, or returns null when none matches. Watch starts a long-running task
 * that subscribes to changes for the same name and raises OnChange with before and after snapshots
 * until the cancellation token is signalled. Both paths escape the name for WQL and share
 * ToServiceStatus.
 */
using System;
using System.Linq;
using System.Management;
using System.Threading;
using System.Threading.Tasks;

namespace IXMEBEX.Edge.TrayIcon.LocalServices
{
    public class WmiServiceQuery
    {
        public string ServiceName { get; }

        public WmiServiceQuery(string serviceName)
        {
            ServiceName = serviceName;
        }

        public Task<ServiceStatus> Query()
        {
            // More than one matching row throws; no match yields null.
            return Task.Run(() => ToServiceStatus(new ManagementObjectSearcher(
                                      $"Select * from Win32_Service Where Name = '{EscapeWql(ServiceName)}'").Get().OfType<
                                      ManagementBaseObject>()
                                  .SingleOrDefault()));
        }

        public event EventHandler<ServiceStatusChanged> OnChange;

        public void Watch(CancellationToken cancellation, TimeSpan timeout)
        {
            Task.Factory.StartNew(() =>
            {
                var query = new WqlEventQuery(
                    "__InstanceModificationEvent",
                    TimeSpan.FromSeconds(1),
                    $"TargetInstance isa 'Win32_Service' and TargetInstance.Name = '{EscapeWql(ServiceName)}' ");
                using (var watcher = new ManagementEventWatcher { Query = query })
                {
                    watcher.Options.Timeout = timeout;
                    watcher.EventArrived += (object sender, EventArrivedEventArgs e) =>
                    {
                        var old = e.NewEvent.Properties["PreviousInstance"].Value as ManagementBaseObject;
                        var current = e.NewEvent.Properties["TargetInstance"].Value as ManagementBaseObject;
                        OnChange?.Invoke(this,
                            new ServiceStatusChanged
                            {
                                Old = ToServiceStatus(old),
                                Current = ToServiceStatus(current),
                            });
                    };

                    watcher.Start();
                    // Blocks this dedicated thread until cancellation; leaving the using block
                    // then disposes the watcher.
                    cancellation.WaitHandle.WaitOne();
                }
            }, cancellation, TaskCreationOptions.LongRunning, TaskScheduler.Default);
        }

        private static string EscapeWql(string value)
        {
            // Backslashes are doubled before quotes are escaped, so a quote's added backslash
            // isn't doubled again; for example, a'b becomes a\'b.
            return value?.Replace("\\", "\\\\").Replace("'", "\\'");
        }

        private static ServiceStatus ToServiceStatus(ManagementBaseObject obj)
        {
            if (obj == null)
            {
                return null;
            }
            return new ServiceStatus
            {
                Status = obj.Properties["Status"].Value as string,
                State = obj.Properties["State"].Value as string,
                AcceptStart = obj.Properties["State"].Value as string == "Stopped",
                AcceptPause = obj.Properties["AcceptPause"].Value as bool? ?? false,
                AcceptStop = obj.Properties["AcceptStop"].Value as bool? ?? false,
                PathName = obj.Properties["PathName"].Value as string,
                ProcessId = obj.Properties["ProcessId"].Value as uint? ?? 0,
                Started = obj.Properties["Started"].Value as bool? ?? false,
                ServiceSpecificExitCode = obj.Properties["ServiceSpecificExitCode"].Value as uint? ?? 0,
            };
        }
    }
}
