/*
 * Base for login tabs that can also run in their own window, holding that window, a background
 * task and the device-type look. UpdateOSIcon maps a device type to an icon key and a background
 * color that subclasses read through ViewIcon and ViewBackground. Its default branch falls back to
 * the Windows icon and logs the unknown type.
 */
using System.Windows;
using System.Text.Json;
using CommunityToolkit.Mvvm.Input;
using System.Windows.Media;
using solmetix.Log;
using solmetix.Utilities;
using solmetix.Iris;
using solmetix.Properties;
using solmetix.Flows;

using CommunityToolkit.Mvvm.Messaging;
using Microsoft.Extensions.DependencyInjection;

namespace solmetix.ViewModel
{
  public class LoginViewBase : TabBase, IStandAloneWndModel, ITabContentTask
  {
    public bool StandAloneWindow { get; set; }
    public Window? ParentWindow { get; set; }
    public BgTask? BackgroundTask { get; set; }
    protected string ViewIcon { get; set; } = string.Empty;

    /// <summary>
    /// Starts at the same color the Windows branch sets, so the view looks like Windows until
    /// UpdateOSIcon runs.
    /// </summary>
    protected Color ViewBackground { get; set; } = Color.FromRgb(6, 50, 127);

    protected void UpdateOSIcon(DEV_TYPE os)
    {
      switch (os)
      {
        // Several device types share one branch: both Windows kinds, and iPad and iPhone.
        case DEV_TYPE.DEV_TYPE_WINDOWS:
        case DEV_TYPE.DEV_TYPE_WINDOWS_METRO:
          ViewIcon = "device_windows";
          ViewBackground = Color.FromRgb(6, 50, 127); //06327f
          break;
        case DEV_TYPE.DEV_TYPE_IPAD:
        case DEV_TYPE.DEV_TYPE_IPHONE:
          ViewIcon = "device_IOS";
          ViewBackground = Color.FromRgb(64, 64, 64); //404040
          break;
        case DEV_TYPE.DEV_TYPE_ANDROID:
          ViewIcon = "device_android";
          ViewBackground = Color.FromRgb(38, 93, 5); //265d05
          break;
        case DEV_TYPE.DEV_TYPE_MAC:
          ViewIcon = "device_apple";
          ViewBackground = Color.FromRgb(74, 83, 108); //4a536c
          break;
        case DEV_TYPE.DEV_TYPE_LINUX:
          ViewIcon = "device_linux";
          ViewBackground = Color.FromRgb(103, 16, 94); // 67105e
          break;
        case DEV_TYPE.DEV_TYPE_WINDOWS_RDP:
          ViewIcon = "device_rdp";
          ViewBackground = Color.FromRgb(182, 81, 38); // b65126
          break;
        case DEV_TYPE.DEV_TYPE_VNC:
          ViewIcon = "device_vnc";
          ViewBackground = Color.FromRgb(15, 0, 185); // 0f00b9
          break;
        // Any other value gets the Windows icon but a grey background instead of the Windows blue,
        // and the numeric value of os is logged under ModuleName.
        default:
          ViewIcon = "device_windows";
          ViewBackground = Color.FromRgb(193, 199, 205);
          CLogger.LOG_ERR(ModuleName, " unknown os({0})", (int)os);
          break;
      }
    }

  }

}
