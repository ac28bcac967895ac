using System;
using System.Threading.Tasks;
using System.Windows;
using solmetix.Flows;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Utilities;
using solmetix.ViewModel;

namespace solmetix
{
    /// <summary>
    /// Starting the program (Main is App.xaml's): the UI process runs the hub, UITask, on its local
    /// port and starts the home process; every other process runs the task its session flag names,
    /// as a client of the hub.
    /// </summary>
    public partial class App
    {
        public ViewModelLocator ViewModelService { get; } = new ViewModelLocator();

        /// <summary>
        /// The hub, in the UI process only.
        /// </summary>
        public UITask uiTask { get; private set; }

        /// <summary>
        /// The task of a home, session or background-actions process.
        /// </summary>
        public BgTask SessionTask { get; private set; }

        protected override void OnStartup(StartupEventArgs e)
        {
            base.OnStartup(e);
            // The tasks end the program themselves (Shutdown) when their work is done.
            ShutdownMode = ShutdownMode.OnExplicitShutdown;
            if (!LaunchInfo.ParseCommandLine(e.Args))
            {
                Shutdown();
                return;
            }
            _ = StartAsync();
        }

        private async Task StartAsync()
        {
            if (Session == 0)
            {
                uiTask = new UITask();
                // The home process connects to the hub once it listens, with the arguments of this
                // process that it reads.
                _ = Task.Run(async () =>
                {
                    await Task.Delay(500);
                    SRProcess.Launch(SRProcess.SR_UI, LaunchInfo.HomeProcessArgs());
                });
                await uiTask.Run();
                return;
            }

            SessionTask = CreateTask((SessionDefs)Session);
            if (SessionTask == null)
            {
                CLogger.LOG_ERR("App", "Unknown session {0}", Session);
                Shutdown();
                return;
            }
            // A session process's window: BgTask.Run shows it once the task is connected to the hub,
            // and the window then asks the hub for the tab that hosts it (BaseAttachableWnd).
            // Like BgTask.CreateAndShowMainWindow, a window that isn't stand-alone is a container.
            var template = TemplateOf((SessionDefs)Session);
            if (template != UITemplate.Unknown)
            {
                MainWindow = new SessionWnd(IsStandAloneWindow ? template : template | UITemplate.Container,
                    SessionTask, IsStandAloneWindow);
                if (!string.IsNullOrEmpty(DisplayName))
                    MainWindow.Title = DisplayName;
                MainWindow.Closed += (s, e) => IsMainWindowClosed = true;
            }
            await SessionTask.Run();
            // Then it asks the home process (through the hub) what to connect to.
            if (SessionTask is RemoteTask || SessionTask is CommonSessionTask)
            {
                SessionTask.Request4ConnectInfo();
                // It then runs its timers until its window closes, and the process ends.
                await SessionTask.RunSessionLoop();
                // A voice call is hung up first, as the toolbar does, so its duration thread ends.
                (SessionTask as RemoteTask)?.ExecuteCommandAction(new TabInfo(), "VoiceCallStop");
                // Its session ends with it: DisconnectServer tells the streamer, then closes.
                (SessionTask as RemoteTask)?.SessionControl?.DisconnectServer();
                (SessionTask as CommonSessionTask)?.SessionControl?.DisconnectServer();
                Shutdown();
            }
        }

        /// <summary>
        /// The tab a session process shows: the template of its session flag.
        /// </summary>
        public static UITemplate TemplateOf(SessionDefs session)
        {
            if (session.HasFlag(SessionDefs.Remote)) return UITemplate.Remote;
            if (session.HasFlag(SessionDefs.FileTransfer)) return UITemplate.FileTransfer;
            if (session.HasFlag(SessionDefs.Chat)) return UITemplate.Chat;
            if (session.HasFlag(SessionDefs.Cmpt) || session.HasFlag(SessionDefs.Ssh)) return UITemplate.CommandPrompt;
            if (session.HasFlag(SessionDefs.WebView)) return UITemplate.WebView;
            return UITemplate.Unknown;
        }

        /// <summary>
        /// The task of a session flag; null for a flag no task has.
        /// </summary>
        public BgTask CreateTask(SessionDefs session)
        {
            if (session.HasFlag(SessionDefs.Dashboard)) return new DashboardTask(this);
            if (session.HasFlag(SessionDefs.BgActions)) return new BackgroundActions(this);
            if (session.HasFlag(SessionDefs.Remote)) return new RemoteTask(this);
            if (session.HasFlag(SessionDefs.FileTransfer)) return new FileTransferTask(this);
            if (session.HasFlag(SessionDefs.Chat)) return new ChatTask(this);
            if (session.HasFlag(SessionDefs.Cmpt) || session.HasFlag(SessionDefs.Ssh)) return new CommandPromptTask(this);
            if (session.HasFlag(SessionDefs.WebView)) return new WebViewTask(this);
            return null;
        }
    }
}
