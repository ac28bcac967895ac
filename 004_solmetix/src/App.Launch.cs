using System.Collections.Generic;
using solmetix.Cloud;
using solmetix.Flows;
using solmetix.Iris;

namespace solmetix
{
    /// <summary>
    /// The program. One exe runs as several processes joined over the local hub socket: started
    /// without a session flag it is the UI process (the hub, UITask), which starts the home process
    /// (-session=64 -port= -theme=, DashboardTask); the home process starts one process per session
    /// with the arguments that ClientData.OutputCmdArgs and DashboardTask.OutputSessionCmdArgs build
    /// (-i -session=&lt;SessionDefs&gt; -id= -name= -dev= -theme= -newtab -sc= -ext= -url=); a URI
    /// (st-business-v4:, or a st-business:// shortcut) starts a background-actions process that hands
    /// the launch to the home process.
    /// </summary>
    public partial class App
    {
        public AppLaunchInfo LaunchInfo { get; } = new AppLaunchInfo();
        public uint Session => LaunchInfo.Session;
        public string SrvUUID => LaunchInfo.SrvUUID;
        public string DisplayName => LaunchInfo.DisplayName;
        public DEV_TYPE SRSDevType => LaunchInfo.SRSDevType;
        public ThemeMode Theme => LaunchInfo.Theme;
        public bool NewWindowForSession => LaunchInfo.NewWindowForSession;
        public bool IsStandAloneWindow => LaunchInfo.IsStandAloneWindow;
        public int ExtraInfo => LaunchInfo.ExtraInfo;
        public string Url => LaunchInfo.Url;
        public ServiceCategoryDefines ServiceCategory => LaunchInfo.ServiceCategory;
        public int LocalAPIPort => LaunchInfo.LocalAPIPort;
        public TabDraggingStyle DraggingStyle => LaunchInfo.DraggingStyle;
        public BgActionCmd ActionCommand => LaunchInfo.ActionCommand;
        public Dictionary<string, object> ActionCommandParameters => LaunchInfo.ActionCommandParameters;
        public string ShortcutToken => LaunchInfo.ShortcutToken;
        public SessionTypeDefs ShortcutSessionType => LaunchInfo.ShortcutSessionType;

        public bool IsMainWindowClosed { get; set; } = false;
    }
}
