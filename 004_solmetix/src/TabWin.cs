using System;
using System.Windows;
using System.Windows.Interop;
using solmetix.Flows;
using solmetix.ViewModel;

namespace solmetix
{
    /// <summary>
    /// Interaction logic for TabWin.xaml
    /// The hub's tabbed window: its tabs are the view models of ViewModelMain.ItemCollection, each
    /// hosting the window of a client process. It counts in WindowBase.OpenWindows while open.
    /// </summary>
    public partial class TabWin : WindowBase
    {
        public TabWin()
        {
            InitializeComponent();
            Loaded += OnLoaded;
            Closed += OnClosed;
            LocationChanged += OnLocationChanged;
            SourceInitialized += (sender, args) =>
            {
                if (DataContext is ViewModelBase vm)
                    vm.TabWinHwnd = new WindowInteropHelper(this).Handle;
                // UITask enables the menus after the data context is set, without a change notice:
                // they read the values again as the window shows.
                HomeMenu.GetBindingExpression(IsEnabledProperty)?.UpdateTarget();
                AccountMenu.GetBindingExpression(IsEnabledProperty)?.UpdateTarget();
            };
            Activated += (sender, args) => { if (DataContext is ViewModelBase vm) vm.Activate = true; };
            Deactivated += (sender, args) => { if (DataContext is ViewModelBase vm) vm.Activate = false; };
        }

        public override string ModuleName => "TabWin";

        /// <summary>
        /// Makes a window (not shown yet) with a new ViewModelMain holding the one tab, selected.
        /// </summary>
        public static TabWin CreateWindowWithOneTab(ITabBase tabBase, UITask uiTask, Point screenPosition, bool isDraggingWithoutContent = false)
        {
            App app = Application.Current as App;
            var vm = app.ViewModelService.ViewModelMain as ViewModelMain;
            vm.uiTask = uiTask;

            TabWin win = new TabWin();
            win.DataContext = vm;
            win.BackgroundTask = uiTask;
            win.Left = screenPosition.X;
            win.Top = screenPosition.Y;
            vm.ItemCollection.CollectionChanged += win.ItemCollection_CollectionChanged;
            vm.AddItem(tabBase);
            vm.SelectedTab = tabBase;

            OpenWindows.Add(win);
            return win;
        }
    }
}
