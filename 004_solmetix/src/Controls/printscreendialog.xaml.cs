/*
 * Code-behind for the print screen dialog; it only builds the XAML content and names the module
 * "PrintScreenBy".
 */
using System.Windows;
using System.Windows.Controls;
using solmetix.Log;
using solmetix.ViewModel;
using Microsoft.Win32;

namespace solmetix.Controls
{
	/// <summary>	Interaction logic for PrintScreenDialog.xaml </summary>
	public partial class PrintScreenDialog : UserControl, ILogSource
	{
		public string ModuleName
		{
			get { return "PrintScreenBy"; }
		}

		public PrintScreenDialog()
		{
			InitializeComponent();
		}
		void OnLoaded(object sender, RoutedEventArgs args)
		{
		}
	}
}
