/*
 * Reports service state to the Windows Service Control Manager through advapi32 SetServiceStatus.
 * One SERVICE_STATUS struct is kept and mutated, so fields set by one call, such as the error
 * codes, persist into later reports. The service handle is fetched through a delegate on every
 * call instead of being stored.
 */
using IXMEBEX.Edge.Engine.Models;
using System;
using System.Runtime.InteropServices;

namespace IXMEBEX.Edge.Console
{
    public class WindowsServiceStatus
    {
        /// <summary>
        /// A mutable struct field, updated in place and passed by reference to native code.
        /// </summary>
        private SERVICE_STATUS ServiceStatus;

        // Constants:
        private const UInt32 SERVICE_WIN32_OWN_PROCESS = 0x00000010;
        // Indicates a service-specific error (used with serviceSpecificExitCode):
        public const uint ERROR_SERVICE_SPECIFIC_ERROR = 1066;

        /// <summary>
        /// Only the service type is set here; the other fields start at zero until a state or error
        /// is reported.
        /// </summary>
        public WindowsServiceStatus(Func<IntPtr> serviceHandleFunc)
        {
            ServiceHandleFunc = serviceHandleFunc;
            ServiceStatus = new SERVICE_STATUS { serviceType = SERVICE_WIN32_OWN_PROCESS };
        }

        private Func<IntPtr> ServiceHandleFunc { get; }
        /// <summary>
        /// Calls the delegate on each access, so the handle can become available after
        /// construction.
        /// </summary>
        private IntPtr ServiceHandle => ServiceHandleFunc();

        public void SetServiceState(State state)
        {
            ServiceStatus.currentState = state;
            SetServiceStatus(ServiceHandle, ref ServiceStatus);
        }

        /// <summary>
        /// With win32ExitCode set to 1066, the Control Manager reads serviceSpecificExitCode, so
        /// the application's own ExitCode value is reported as the stop reason.
        /// </summary>
        public void SetServiceSpecificErrorCode(ExitCode exitCode)
        {
            ServiceStatus.win32ExitCode = ERROR_SERVICE_SPECIFIC_ERROR;
            ServiceStatus.serviceSpecificExitCode = (uint)exitCode;
            ServiceStatus.currentState = State.SERVICE_STOPPED;
            SetServiceStatus(ServiceHandle, ref ServiceStatus);
        }

        /// <summary>
        /// Sequential layout with seven 32-bit fields matches the native SERVICE_STATUS structure;
        /// reordering or resizing the fields would break marshalling.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct SERVICE_STATUS
        {
            public UInt32 serviceType;
            public State currentState;
            public UInt32 controlsAccepted;
            public UInt32 win32ExitCode;
            public UInt32 serviceSpecificExitCode;
            public UInt32 checkPoint;
            public UInt32 waitHint;
        };

        /// <summary>
        /// Values are the Win32 service state constants and are passed to the native call
        /// unchanged.
        /// </summary>
        public enum State : int
        {
            SERVICE_STOPPED = 0x00000001,
            SERVICE_START_PENDING = 0x00000002,
            SERVICE_STOP_PENDING = 0x00000003,
            SERVICE_RUNNING = 0x00000004,
            SERVICE_CONTINUE_PENDING = 0x00000005,
            SERVICE_PAUSE_PENDING = 0x00000006,
            SERVICE_PAUSED = 0x00000007,
        }

        [DllImport("advapi32.dll", EntryPoint = "SetServiceStatus")]
        private static extern bool SetServiceStatus(IntPtr hServiceStatus, ref SERVICE_STATUS lpServiceStatus);

    }
}
