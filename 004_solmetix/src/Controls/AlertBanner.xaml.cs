/*
 * Code-behind for the alert banner: it loads its XAML, subscribes an empty load handler and
 * reports "AlertBanner" as its log module name.
 */
namespace solmetix.Controls;
using solmetix.Log;


/// <summary>
/// Interaction logic for AlertBanner.xaml
/// </summary>
public partial class AlertBanner : ILogSource
{
    public AlertBanner()
    {
        InitializeComponent();
        Loaded += OnLoaded;
    }

    public string ModuleName => "AlertBanner";

    private void OnLoaded(object sender, System.Windows.RoutedEventArgs args)
    {
    }
}
