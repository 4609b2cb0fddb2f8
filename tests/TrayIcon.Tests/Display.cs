using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using Xunit;

// Mono's Windows Forms and GDI+ are not for several threads at once.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace TrayIcon.Tests
{
    // Windows Forms under Mono needs an X display: where none is set, an Xvfb of the tests' own is started (ending
    // after the test run). As in the tray program, the menu lives on one thread that runs the message loop, and the
    // tray's work reaches it through Invoke. PulseTrayIcon reads its icon from the program file named by the
    // application domain, relative to the working folder, so the tests work from the runner's folder.
    static class Display
    {
        static readonly object Lock = new object();
        static Control _ui;

        public static T OnUiThread<T>(Func<T> func)
        {
            Ensure();
            return (T)_ui.Invoke(func);
        }

        public static Process Sh(string command) => Process.Start(new ProcessStartInfo("sh", $"-c \"{command}\"") { UseShellExecute = false });

        public static void WaitUntil(Func<bool> condition)
        {
            for (var i = 0; i < 100 && !condition(); i++) Thread.Sleep(100);
            Assert.True(condition());
        }

        static void Ensure()
        {
            lock (Lock)
            {
                if (_ui != null) return;
                Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory);
                if (string.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")))
                {
                    var number = 100 + Process.GetCurrentProcess().Id % 800;
                    // the Xvfb ends once this process has ended (ending it earlier would end this process through Xlib)
                    var pid = Process.GetCurrentProcess().Id;
                    Sh($"Xvfb :{number} -nolisten tcp -screen 0 800x600x24 >/dev/null 2>&1 & tail --pid={pid} -f /dev/null; kill $!");
                    WaitUntil(() => File.Exists($"/tmp/.X11-unix/X{number}"));
                    Environment.SetEnvironmentVariable("DISPLAY", $":{number}");
                }

                var ready = new ManualResetEventSlim();
                var thread = new Thread(() =>
                {
                    _ui = new Control();
                    _ui.CreateControl();
                    ready.Set();
                    Application.Run();
                }) { IsBackground = true };
                thread.SetApartmentState(ApartmentState.STA);
                thread.Start();
                ready.Wait();
            }
        }
    }
}
