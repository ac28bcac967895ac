/*
 * A tab view model that names its model and module "TabWebView". It passes dot-free property names
 * and most background commands to its base class, and keeps a few SetProperty-backed session
 * properties plus plain window and task references.
 */
using ChromeTabs;
using CommunityToolkit.Mvvm.Input;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Web.WebView2.Core;
using System;
using System.Collections.Concurrent;
using System.Data.Common;
using System.Security.Policy;
using System.Text.Json;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;
using System.Windows.Media.Animation;
using System.Windows.Threading;
using solmetix;
using solmetix.Flows;
using solmetix.Iris;
using solmetix.Log;
using Point = System.Windows.Point;
using ToolTip = System.Windows.Controls.ToolTip;

namespace solmetix.ViewModel
{
	public class TabWebView : TabCommonSession, ITabContentTask, IStandAloneWndModel
	{
		public Action<int> OnSwitchSystemTool;

		public Func<Task> OnTabClose { get; set; }

		public Visibility IconExtraInfoVisibility { get; set; } = Visibility.Collapsed;

		public string ExtraInfoTooltip { get; set; } = "";

		public TabWebView() 
		{
			ModelName = "TabWebView";
		}

		public override string ModuleName {
			get {
				return "TabWebView";
			}
		}

		override public bool SetPropValue(string name, object value)
		{
			bool is_ok = false;
			// Only names without a dot reach the base class. A dotted name such as "a.b" is split
			// at its first dot, nothing is stored, and the call returns false.
			int dot = name.IndexOf('.');
			if (dot == -1)
			{
				is_ok = base.SetPropValue(name, value);
			}
			else
			{
				var nameIcon = name.Substring(0, dot);
				var icon = name.Substring(dot + 1);

			}
			return is_ok;
		}

		override public bool SetPropValue(string name, string value)
		{
			bool is_ok = false;
			// Follows the same dot rule as the object overload above.
			int dot = name.IndexOf('.');
			if (dot == -1)
			{
				is_ok = base.SetPropValue(name, value);
			}
			else
			{
				var nameIcon = name.Substring(0, dot);
				var icon = name.Substring(dot + 1);
			}
			return is_ok;
		}

		override public bool PreUICommandHandle(string Action)
		{
			bool is_handled = false;
			// The action only has to contain the text somewhere; whatever the action, the method
			// returns false.
			if (Action.Contains("LaunchSession"))
			{
				var parts = Action.Split('-');
				if (parts.Length >= 2)
				{
				}
			}
			return is_handled;
		}


		override public bool BgCommandAction(string Action)
		{
			bool is_handled = false;

			// SyncRemoteSessionToolBar is reported as unhandled and is not passed to the base
			// class; every other action goes to the base.
			if (Action == "SyncRemoteSessionToolBar")
			{
			}
			else
			{
				is_handled = base.BgCommandAction(Action);
			}
			return is_handled;
		}

		/// <summary>
		/// Because the field is public it can be written directly, which bypasses the SetProperty
		/// call in ConnectAsAdmin's setter.
		/// </summary>
		public bool _connectAsAdmin = false;
		public bool ConnectAsAdmin
		{
			get
			{
				return this._connectAsAdmin;
			}
			set
			{
				this.SetProperty<bool>(ref this._connectAsAdmin, value, "ConnectAsAdmin");
			}
		}

		private string _sosId = string.Empty;
		public string SOSID
		{
			get { return _sosId; }
			set { this.SetProperty<string>(ref this._sosId, value, "SOSID"); }
		}

		private Visibility _ShowSessionNote = Visibility.Collapsed;
		public Visibility ShowSessionNote
		{
			get { return _ShowSessionNote; }
			set { this.SetProperty<Visibility>(ref this._ShowSessionNote, value, "ShowSessionNote"); }
		}

		public BgTask BackgroundTask { get; set; }

		public bool StandAloneWindow { get; set; }

		public Window ParentWindow { get; set; }
	}
}
