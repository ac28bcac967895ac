/*
 * Redirects configured USB devices to a remote session and manages a local USB service. Run, on
 * its own thread, waits one second, logs the task's local devices, then sends an attach for each
 * configured hardware id that matches a local device, and arms the task's device-change timer once
 * anything was attached. IsAutoRedirected reports that outcome. The static methods check, install
 * or uninstall the service named by USB_SERVICE_NAME, each returning false first when GetOSVerEx
 * returns below 5. Install and uninstall launch a batch script through Elevator.exe and, when not
 * asynchronous, wait for it and then check the service state.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.ServiceProcess;
using System.Threading.Tasks;
using common;
using common.Utilities;
using solmetix.Common;
using solmetix.Flows;
using solmetix.Log;
using solmetix.Utilities;
using solmetix.ViewModel;

namespace solmetix.RemoteUsb
{
    public class RemoteUsbAutoRedirectHelper : BaseThread, ILogSource
    {
        public const string USB_SERVICE_NAME = "SelronoUsbService";

        /// <summary>
        /// Set once any configured device was found and attached. Nothing resets it, so it stays
        /// true for the life of this helper.
        /// </summary>
        private bool _isAutoRedirected = false;

        /// <summary>
        /// Hardware ids to redirect, matched by exact string equality against each local device's
        /// HardwareId.
        /// </summary>
        private List<string> _autoDevices;
        private RemoteTask _remoteTask;

        public string ModuleName
        {
            get
            {
                return "AutoRedirectHelper";
            }
        }

        public RemoteUsbAutoRedirectHelper(RemoteTask task, List<string> autoDevices)
        {
            _remoteTask = task;
            _autoDevices = autoDevices;
        }

        /// <summary>
        /// Being async void, Run returns to BaseThread at the first await and the rest continues
        /// asynchronously. Callers cannot await its completion, so IsAutoRedirected may read false
        /// until the loop has finished.
        /// </summary>
        protected override async void Run()
        {
            await Task.Delay(1000);

            CLogger.LOG_DEBUG(this.ModuleName, "start remote usb auto redirect, show local device list");
            foreach (var localDevice in _remoteTask.LocalDevices)
            {
                CLogger.LOG_DEBUG(this.ModuleName, "Device: " + localDevice.HardwareId);
            }

            foreach (var autoDevice in _autoDevices)
            {
                CLogger.LOG_DEBUG(this.ModuleName, "try to auto redirect device " + autoDevice);

                // Takes the first local device whose HardwareId equals the configured id, or null.
                // Ids with no local match are only logged.
                var device = _remoteTask.LocalDevices.TryFinding(o => o.HardwareId == autoDevice, null);
                if (device != null)
                {
                    CLogger.LOG_DEBUG(this.ModuleName, "remote usb auto redirect device: " + device.HardwareId);
                    // Attaches are sent one at a time, each awaited before the next id is tried.
                    await _remoteTask.SendRemoteUsbAttach(device.HardwareId, false);
                    _isAutoRedirected = true;
                }
                else
                {
                    CLogger.LOG_DEBUG(this.ModuleName, "remote usb auto redirect not found device: " + autoDevice);
                }
            }

            if (_isAutoRedirected)
            {
                // Armed only when at least one attach was sent.
                this._remoteTask.SetDeviceChangeTimer(1000);
            }
        }

        public bool IsAutoRedirected()
        {
            return _isAutoRedirected;
        }

        public static bool IsUsbServiceRunning()
        {
            var osVer = new Win32.OSVERSIONINFOEXW();
            var res = Win32.GetOSVerEx(ref osVer);
            if ((int)res < 5)
            {
                return false;
            }

            // Existence is checked before opening a controller by name, because reading Status of
            // a service that does not exist throws InvalidOperationException.
            var services = ServiceController.GetServices();
            var exists = services.Any(s => s.ServiceName == USB_SERVICE_NAME);
            // GetServices returns one controller per service; each is disposed once the name check
            // is done.
            foreach (var s in services)
            {
                s.Dispose();
            }

            if (!exists)
            {
                return false;
            }

            using (var srv = new ServiceController(USB_SERVICE_NAME))
            {
                return srv.Status == ServiceControllerStatus.Running;
            }
        }

        public static bool InstallUsbService(bool bAsync)
        {
            var osVer = new Win32.OSVERSIONINFOEXW();
            var res = Win32.GetOSVerEx(ref osVer);
            if ((int)res < 5)
            {
                return false;
            }

            // Elevator.exe is expected in the parent of the entry assembly's folder, and the batch
            // path is passed to it as an argument.
            var exePath = Path.GetDirectoryName(Assembly.GetEntryAssembly().Location);
            Process process = null;
            process = Process.Start(exePath + "\\..\\Elevator.exe",
                "runascmd Driver\\STVirtualUSB\\install_service.bat");

            // Process.Start can return null when no new process was started; that is reported as
            // failure.
            if (process == null)
            {
                return false;
            }

            if (!bAsync)
            {
                // Waits for the install script to end, then returns whether the service is running.
                process.WaitForExit();
                return IsUsbServiceRunning();
            }

            // Asynchronous mode only reports that the script was launched, not that the service is
            // installed.
            return true;
        }

        public static bool UninstallUsbService(bool bAsync)
        {
            var osVer = new Win32.OSVERSIONINFOEXW();
            var res = Win32.GetOSVerEx(ref osVer);
            if ((int)res < 5)
            {
                return false;
            }

            var exePath = Path.GetDirectoryName(Assembly.GetEntryAssembly().Location);
            Process process = null;
            process = Process.Start(exePath + "\\..\\Elevator.exe",
                "runascmd Driver\\STVirtualUSB\\uninstall_service.bat");
            if (process == null)
            {
                return false;
            }

            if (!bAsync)
            {
                process.WaitForExit();
                // Returns whether the service is no longer running once the script has ended, so a
                // completed uninstall returns true.
                return !IsUsbServiceRunning();
            }

            return true;
        }
    }
}
