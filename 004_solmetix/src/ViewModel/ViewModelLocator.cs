/*
 * Builds the view model services once, in the constructor. A dependency injection container
 * supplies the main view model, and a tab factory maps each UITemplate value to the tab class
 * created for it.
 */
using Microsoft.Extensions.DependencyInjection;
using System;

namespace solmetix.ViewModel
{
    public class ViewModelLocator
    {
        private IServiceProvider Services { get; }
        public TabViewModelFactory TabServicesFactory { get; }
        public ViewModelLocator()
        {
            Services = ConfigureServices();
            TabServicesFactory = ConfigureTabServices();
        }
        static IServiceProvider ConfigureServices()
        {
            var services = new ServiceCollection();
            // Only IViewModelMain is registered, so GetService on this container returns null for
            // any other service type.
            services.AddTransient<IViewModelMain, ViewModelMain>();

            return services.BuildServiceProvider();
        }
        static TabViewModelFactory ConfigureTabServices()
        {
            TabViewModelFactory tabServicesFactory = new TabViewModelFactory();
            // One registration per tab type, pairing a UITemplate value with the class the factory
            // creates for it.
            tabServicesFactory.AddTemplate<TabContainer>(UITemplate.Container, false);
            tabServicesFactory.AddTemplate<TabRemote>(UITemplate.Remote, false);
            tabServicesFactory.AddTemplate<TabFileTransfer>(UITemplate.FileTransfer, false);
            tabServicesFactory.AddTemplate<TabCommandPrompt>(UITemplate.CommandPrompt, false);
            tabServicesFactory.AddTemplate<TabPerformanceStatus>(UITemplate.PerformanceStatus, false);
            tabServicesFactory.AddTemplate<TabChat>(UITemplate.Chat, false);
            tabServicesFactory.AddTemplate<TabComputerList>(UITemplate.ComputerList, false);
            tabServicesFactory.AddTemplate<TabLogin>(UITemplate.Login, false);
            tabServicesFactory.AddTemplate<TabSos>(UITemplate.Sos, false);
            tabServicesFactory.AddTemplate<TabServiceDesk>(UITemplate.ServiceDesk, false);
            tabServicesFactory.AddTemplate<TabWebView>(UITemplate.WebView, false);
            tabServicesFactory.AddTemplate<TabOptionConfig>(UITemplate.OptionConfig, false);
            tabServicesFactory.AddTemplate<TabFeedback>(UITemplate.Feedback, false);
            tabServicesFactory.AddTemplate<TabTwoStepVerification>(UITemplate.TwoStepVerification, false);
            tabServicesFactory.AddTemplate<TabSample>(UITemplate.Sample, false);
            return tabServicesFactory;
        }

        /// <summary>
        /// Resolved from the container on every read. With the transient registration, each read
        /// returns a new ViewModelMain and no instance is shared.
        /// </summary>
        public IViewModelMain ViewModelMain => Services.GetService<IViewModelMain>();

        public static void Cleanup()
        {
        }
    }
}
