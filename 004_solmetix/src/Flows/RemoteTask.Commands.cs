/*
 * Routes string commands for a remote-session tab to the code that acts on them. The
 * Task-returning overload forwards to the async void override. That override first tests substring
 * and prefix forms for commands that carry an argument, then uses an exact-match switch for the
 * rest. The cases read and change shared state: `_sessionDataModel` for settings, preferences,
 * trial and policy checks, `_sessionCtrl` for messages to the remote side, and the `Tabs`
 * collection for view-model updates. Cases that `break` fall through to a final call that puts
 * focus back on the remote desktop, while cases that `return` skip it.
 */
using solmetix.Components;
using System;
using System.Text.Json.Nodes;
using System.Threading.Tasks;
using System.Collections.Generic;
using System.Diagnostics;
using System.Management;
using System.Runtime.InteropServices;
using System.ServiceProcess;
using System.Web;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Interop;
using System.Windows.Threading;
using ChromeTabs;
using common.IPC;
using CommunityToolkit.Mvvm.Messaging;
using solmetix.Common;
using solmetix.Communication;
using solmetix.DragDrop;
using solmetix.Iris;
using static solmetix.Iris.SOSAR;
using solmetix.Log;
using solmetix.Properties;
using solmetix.Sessions;
using solmetix.Sessions.Info;
using solmetix.Sessions.Kibana;
using solmetix.Utilities;
using solmetix.ViewModel;
using AlbeNix;
using AudioQualityOption = solmetix.ViewModel.SessionPreference.AudioQuality.AudioQualityOption;
using VOICE_CHAT_REASON = solmetix.Iris.IRISCommand.VOICE_CHAT_REASON;
using BgTaskExecutionInfo = solmetix.Flows.TabInfo;

namespace solmetix.Flows
{
	public partial class RemoteTask : BgTask, IPCListener, IRemoteControl, ISessionCtrlListener, IVideoSource, IRemotePrintListener, IVideoRecord, IRemoteMicMgr, IDataBindingNotification, IStreamWrapperListener, IVoiceChatMgr, IRemoteUsbSocketListener, ICameraSourceListener
	{
		/// <summary>
		/// A command from the tab's page or the hub: ExecuteCommandAction below runs it, and the
		/// callers do not wait for it.
		/// </summary>
		protected Task ExecuteCommandAction(string cmd, TabInfo info, JsonNode jNode)
		{
			// The arguments are reordered to fit the override's signature. Because the override is
			// async void, the Task returned here is already complete before any awaited step
			// inside it finishes, such as camera start, side panels or session notes.
			ExecuteCommandAction(info, cmd);
			return Task.CompletedTask;
		}

		/// <summary>
		/// As an async void method, an exception thrown after its first await does not reach the
		/// caller through a Task. The tab's view model is cast to TabRemote once, and most cases
		/// use that local.
		/// </summary>
		public override async void ExecuteCommandAction(BgTaskExecutionInfo info, string cmd)
		{
			// A null or empty command does nothing at all, not even the final focus reset.
			if (cmd != null && cmd != string.Empty)
			{
				// A failed cast is only logged and dispatch still goes on. Some branches check
				// tabRemote for null, and others use it directly.
				TabRemote tabRemote = info.ViewModel as TabRemote;
				if (tabRemote == null)
				{
					CLogger.LOG_INFO(ModuleName, "!!!ViewModel is not TabRemote!!!", Array.Empty<object>());
				}
				CLogger.LOG_INFO(ModuleName, "ExecuteCommandAction({0}),tab:{1}", new object[]
				{
					cmd,
					(tabRemote != null) ? tabRemote.UIKey : null
				});
				// Commands with an argument appended are matched by Contains or StartsWith before
				// the exact switch, so they never reach it. For example, the monitor branches
				// below build "RSSwitchMonitors_7" from a mode list starting with 7, and that
				// string lands here. Each of these early branches returns, so it skips the focus
				// reset at the end.
				if (cmd.Contains("RSSwitchMonitors"))
				{
					this.SwitchMonitor(cmd, false, (tabRemote != null) ? tabRemote.UIKey : null);
					return;
				}
				if (cmd.Contains("ToolbarShare"))
				{
					this.SwitchTerminalSession(cmd);
					return;
				}
				if (cmd.StartsWith("RSSwitchFrameRate"))
				{
					this.HandleSwitchFps(cmd, tabRemote);
					return;
				}
				if (cmd.StartsWith("RSShowRemoteCursor"))
				{
					this.HandleShowCursors(cmd, tabRemote);
					return;
				}
				// From here on the match is exact and case-sensitive, so lower-case names such as
				// "windowminimized" are separate keys. Cases that return skip the focus reset
				// after the switch.
				switch (cmd)
				{
				case "RSRemoteMicEnable":
					// The checks run in order. First it checks whether the team subscription
					// supports remote mic, offering a trial message if the feature is triable and
					// a wrong-subscription box if not. Next comes an admin-disable check. Only
					// when both pass does the mic start.
					if (!this._sessionDataModel.TeamFeaturesInfo.IsSupportRemoteMic(TeamTypeCode.Max, this._sessionDataModel.BaseSetting.IsSos))
					{
						if (this._sessionDataModel.IsFeatureTriable(SessionDataModel.TrialFeatureType.RemoteMic))
						{
							this.ShowTrialMsg(Resources.IDS_TOOLBAR_REMOTE_MIC);
						}
						else
						{
							string msgString = string.Format(Resources.IDS_MSG_FEATURE_WRONG_SUBSCRIPTION_FMT, Resources.IDS_TOOLBAR_REMOTE_MIC);
							this.ShowModalMessageBox(Resources.IDS_TOOLBAR_REMOTE_MIC, msgString, ModalMsgBoxType.Common, null, null);
						}
					}
					else if (this._isRemoteMicDisableByAdmin)
					{
						this.ShowModalMessageBox(Resources.IDS_TOOLBAR_REMOTE_MIC, string.Format(Resources.IDS_MSG_FEATURE_DISABLED_BY_ADMIN_FMT, Resources.IDS_TOOLBAR_REMOTE_MIC), ModalMsgBoxType.Common, null, null);
					}
					else
					{
						this.StartRemoteMic(info);
					}
					break;
				case "RSRemoteMicDisable":
					this.StopRemoteMic(info);
					break;
				case "RSRemoteCameraEnable":
				{
					// When bit 14 of the in-session status flags is on, the enable request is
					// ignored. This case sets that same bit further down after a local webcam init
					// failure, so once that failure happens, later enable requests do nothing.
					if (this._sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.IsFlagOn(14U))
					{
						break;
					}
					// The null-conditional means a missing camera manager does not count as
					// admin-disabled, and the flow goes on to start capture.
					if (this._remoteCameraMgr?.RemoteCameraState == RemoteCameraStateType.AdmDisabled)
					{
						string translatedCaption = Resources.IDS_TOOLBAR_REMOTE_CAMERA;
						string translatedMsg = Resources.IDS_COMMON_DISABLED_BY_ADMIN;
						this.ShowModalMessageBox(translatedCaption, translatedMsg, ModalMsgBoxType.Common, null, null);
						this.UpdateRemoteCameraUI();
						break;
					}
					// Start is awaited. On failure, capture is stopped first, and then the
					// manager's state decides whether the local-webcam failure message is shown.
					if (!await this.StartRemoteCameraCapturing())
					{
						this.StopRemoteCameraCapturing();
						if (this._remoteCameraMgr.RemoteCameraState == RemoteCameraStateType.InitLocalWebCamFailed)
						{
							string translatedCaption2 = Resources.IDS_TOOLBAR_REMOTE_CAMERA;
							string translatedMsg2 = Resources.IDS_MSG_REMOTE_CAMERA_ACTION_FAILED_LOCAL;
							this.ShowModalMessageBox(translatedCaption2, translatedMsg2, ModalMsgBoxType.Common, null, null);
							this.UpdateRemoteCameraUI();
							this._sessionDataModel.BaseSetting.ClientFlagsObj.InSessionStatusFlagObj.SetFlag(14U, true);
						}
					}
					break;
				}
				case "RSRemoteCameraDisable":
					this.StopRemoteCameraCapturing();
					this.UpdateRemoteCameraUI();
					break;
				case "VideoProfileBestQualityWithYUV444":
					// A triable 444 feature shows the trial message after the quality menu is
					// re-evaluated, and no profile is applied. Otherwise IsSupportPPYUV444(true)
					// is checked before IsSupportPPYUV444(false), choosing between the two 444
					// profiles. If neither is supported, a wrong-subscription box is shown.
					if (this._sessionDataModel.IsFeatureTriable(SessionDataModel.TrialFeatureType.VideoBestQuality444))
					{
						this.DetermineQualitySettingMenu();
						this.ShowTrialMsg(Resources.IDS_PERFORMANCE_PROFILE);
					}
					else if (this._sessionDataModel.IsSupportPPYUV444(true))
					{
						this.SetVideoProfile(EncoderProfile.Quality265_444);
					}
					else if (this._sessionDataModel.IsSupportPPYUV444(false))
					{
						this.SetVideoProfile(EncoderProfile.Quality264_444);
					}
					else
					{
						string qualityMsg = string.Format(Resources.IDS_MSG_FEATURE_WRONG_SUBSCRIPTION_FMT, Resources.IDS_MSG_QUAILTY_OPTIONS_CAP);
						this.ShowModalMessageBox(Resources.IDS_MSG_QUAILTY_OPTIONS_CAP, qualityMsg, ModalMsgBoxType.Common, null, null);
					}
					break;
				case "VideoProfileBestQuality":
					this.SetVideoProfile(EncoderProfile.A); // A: best quality (SetVideoProfile)
					break;
				case "VideoProfileOriginal":
					this.SetVideoProfile(EncoderProfile.Default);
					break;
				case "VideoProfileBestSpeed":
					this.SetVideoProfile(EncoderProfile.B); // B: best speed
					break;
				case "RSStartRecording":
					// The second argument starts or stops recording. Both commands pass false as
					// the third argument.
					this.ProcSessionRecording(info.ViewModel, true, false);
					break;
				case "RSStopRecording":
					this.ProcSessionRecording(info.ViewModel, false, false);
					break;
				case "RSOverview":
					// RSOverview, RSBack, RSHome and RSMenu all send control message type 66 with
					// the session's device type as wparam, and the same second argument. They
					// differ only in lparam: 3 for overview, 2 for back, 1 for home, 4 for menu.
					this.SendControlMsg(new ControlMsg
					{
						type = 66U,
						wparam = (uint)this._sessionDataModel.BaseSetting.SrsDevType,
						lparam = 3U
					}, 4294967280U);
					break;
				case "RSSwitchNextMonitor":
				{
					// A lifted comparison on a null MultiMonitorInformation gives false, so a
					// missing monitor list breaks out just like a single monitor would.
					if (this._sessionCtrl == null || !(this._sessionDataModel.MultiMonitorInformation?.Monitors.Count > 1))
					{
						break;
					}
					// When the active ID is 4294967294U or uint.MaxValue, the same two values the
					// RDP TMM promo commands pass below, SwitchNextMonitor is not used. Instead
					// the first entry of the TMM mode list is turned into a
					// "RSSwitchMonitors_<id>" string. For example, list [7, 9] gives
					// "RSSwitchMonitors_7", which goes to SwitchMonitor. An empty or unavailable
					// list is logged as an error.
					if (this._sessionDataModel.MultiMonitorInformation?.ActiveID == 4294967294U || this._sessionDataModel.MultiMonitorInformation?.ActiveID == uint.MaxValue)
					{
						string text2 = "";
						List<uint> list;
						if (this._sessionDataModel.MultiMonitorInformation != null && this._sessionDataModel.MultiMonitorInformation.GetTMMModeList(out list) && list.Count > 0)
						{
							text2 = string.Format("{0}_{1}", "RSSwitchMonitors", list[0]);
						}
						if (string.IsNullOrEmpty(text2))
						{
							CLogger.LOG_ERR(ModuleName, " failed to switch to first monitor", Array.Empty<object>());
							break;
						}
						this.SwitchMonitor(text2, false, (tabRemote != null) ? tabRemote.UIKey : null);
						break;
					}
					// Only a successful switch disables the monitor menu and sets
					// `_nextMonitorClicked` and `_firstFrame`. A failure logs its numeric error
					// code and leaves these unchanged.
					ERROR_RESULT eerror_RESULT = this._sessionCtrl.SwitchNextMonitor();
					if (eerror_RESULT == ERROR_RESULT.ERROR_SUCCESS)
					{
						this.EnableMonitorMenu(false);
						this._nextMonitorClicked = true;
						this._firstFrame = true;
						break;
					}
					CLogger.LOG_ERR(ModuleName, "next monitor(err:{0})", new object[]
					{
						(int)eerror_RESULT
					});
					break;
				}
				case "RSSwitchPreviousMonitor":
				{
					MultiMonitorInfo multiMonitorInformation3 = this._sessionDataModel.MultiMonitorInformation;
					if (multiMonitorInformation3 == null)
					{
						break;
					}
					// This uses the same two special active IDs as the next-monitor case, and
					// jumps to the first mode-list entry through SwitchMonitor's string form.
					if (multiMonitorInformation3.ActiveID == 4294967294U || multiMonitorInformation3.ActiveID == uint.MaxValue)
					{
						string text3 = "";
						List<uint> list2;
						if (multiMonitorInformation3.GetTMMModeList(out list2) && list2.Count > 0)
						{
							text3 = string.Format("{0}_{1}", "RSSwitchMonitors", list2[0]);
						}
						if (string.IsNullOrEmpty(text3))
						{
							CLogger.LOG_ERR(ModuleName, " failed to switch to first monitor", Array.Empty<object>());
							break;
						}
						this.SwitchMonitor(text3, false, (tabRemote != null) ? tabRemote.UIKey : null);
						break;
					}
					else
					{
						// The previous index wraps around. With 3 entries, ActiveIndex 0 gives
						// index 2 and ActiveIndex 2 gives index 1. If GetTMMModeList returns
						// false, num4 stays 0 and SwitchMonitor(0) is still called.
						uint num4 = 0U;
						List<uint> list3;
						if (multiMonitorInformation3.GetTMMModeList(out list3))
						{
							int activeIndex = multiMonitorInformation3.ActiveIndex;
							int index = (activeIndex == 0) ? (list3.Count - 1) : (activeIndex - 1);
							num4 = list3[index];
						}
						ERROR_RESULT eerror_RESULT2 = this._sessionCtrl.SwitchMonitor(num4);
						if (eerror_RESULT2 == ERROR_RESULT.ERROR_SUCCESS)
						{
							this.EnableMonitorMenu(false);
							this._nextMonitorClicked = true;
							this._firstFrame = true;
							break;
						}
						CLogger.LOG_ERR(ModuleName, "next monitor(err:{0})", new object[]
						{
							(int)eerror_RESULT2
						});
						break;
					}
				}
				case "RSSwitchRDPTMMAIOPromo":
					// The two promo commands differ only in which special monitor ID they hand to
					// ShowSwitchingRDPTMM.
					this.ShowSwitchingRDPTMM(4294967295U, tabRemote);
					break;
				case "RSSwitchRDPTMMAIMPromo":
					this.ShowSwitchingRDPTMM(4294967294U, tabRemote);
					break;
				case "RSSwitchZoomOption":
				{
					// This branch only logs the first checked child of the ScreenSetting menu that
					// belongs to the "ZoomOption" radio group. Nothing is sent to the remote side
					// from here.
					ToolMenuItem toolMenuItem = ToolMenuItem.FindWithModelName(tabRemote.ToolMenu, "ScreenSetting");
					if (toolMenuItem == null)
					{
						break;
					}
					ToolMenuItem toolMenuItem2 = null;
					using (IEnumerator<ToolMenuItem> enumerator = toolMenuItem.Children.GetEnumerator())
					{
						while (enumerator.MoveNext())
						{
							ToolMenuItem toolMenuItem3 = enumerator.Current;
							if (toolMenuItem3.IsChecked && toolMenuItem3.RadioGroup == "ZoomOption")
							{
								toolMenuItem2 = toolMenuItem3;
								break;
							}
						}
					}
					if (toolMenuItem2 != null)
					{
						CLogger.LOG_INFO(ModuleName, "Zoom Option: {0}", new object[]
						{
							toolMenuItem2.Title
						});
						break;
					}
					CLogger.LOG_INFO(ModuleName, "Not found select Zoom Option", Array.Empty<object>());
					break;
				}
				case "RSSwitchScreenPercentage":
				{
					// Like the zoom case, this only logs the first checked child of the percentage
					// menu, and changes nothing.
					ToolMenuItem toolMenuItem4 = ToolMenuItem.FindWithModelName(tabRemote.ToolMenu, "MenuPercentage");
					if (toolMenuItem4 == null)
					{
						CLogger.LOG_INFO(ModuleName, "not found percentage menu", Array.Empty<object>());
						break;
					}
					ToolMenuItem toolMenuItem5 = null;
					using (IEnumerator<ToolMenuItem> enumerator = toolMenuItem4.Children.GetEnumerator())
					{
						while (enumerator.MoveNext())
						{
							ToolMenuItem toolMenuItem6 = enumerator.Current;
							if (toolMenuItem6.IsChecked)
							{
								toolMenuItem5 = toolMenuItem6;
								break;
							}
						}
					}
					if (toolMenuItem5 != null)
					{
						CLogger.LOG_INFO(ModuleName, "selected percentage: {0}", new object[]
						{
							toolMenuItem5.Title
						});
						break;
					}
					CLogger.LOG_INFO(ModuleName, "not found selected percentage item", Array.Empty<object>());
					break;
				}
				case "RSViewOnly":
				{
					ITabBase viewModel = info.ViewModel;
					// A separate local is kept because the Cancel delegate captures it and runs
					// later, after this method has moved on.
					TabRemote tr = viewModel as TabRemote;
					if (tr == null)
					{
						break;
					}
					// When EnableViewOnly is already on, VNC sessions toggle at once. Other device
					// types first ask for confirmation: OK toggles, and Cancel sets the tab's
					// capture video back to Visible.
					if (this._sessionDataModel.BaseSetting.ClientFlagsObj.EnableViewOnly)
					{
						if (this._sessionDataModel.BaseSetting.SrsDevType == DEV_TYPE.DEV_TYPE_VNC)
						{
							this.SwitchViewOnly();
							break;
						}
						this.ShowModalMessageBox(Resources.IDS_MSG_DISABLE_VIEW_ONLY_TTL, Resources.IDS_MSG_DISABLE_VIEW_ONLY_DESC, ModalMsgBoxType.YesNo, new KeyValuePair<string, Action<object>>[]
						{
							new KeyValuePair<string, Action<object>>("OK", delegate(object _)
							{
								this.SwitchViewOnly();
							}),
							new KeyValuePair<string, Action<object>>("Cancel", delegate(object _)
							{
								tr.ShowCaptureVideo = Visibility.Visible;
							})
						}, null);
						break;
					}
					this.SwitchViewOnly();
					break;
				}
				case "RSScreenOptionClear":
				case "RSViewOnlyLaserPointer":
				case "RSViewOnlyPen":
					// All three annotation commands go to ProcessAnnotation, which gets the
					// command name to tell them apart.
					this.ProcessAnnotation(cmd);
					break;
				case "RSShowPerformance":
					this.ShowPerformanceStatus();
					break;
				case "RSFullScreen":
				{
					// The new full-screen state is the opposite of the tab's current mode, so each
					// command toggles it.
					bool flag = tabRemote.IsFullScreenMode();
					this.SetFullScreen(tabRemote, !flag);
					break;
				}
				case "FullScreenIfSingleTab":
					// This command is forwarded as-is to the UI command path for this tab's key.
					this.UICommandAction(info.Key, cmd);
					break;
				case "RSALT_CTRL_DEL":
					this.SendCtrlAltDelMsg();
					break;
				case "RSFileTransfer":
					this.SwitchToFileMgr();
					break;
				case "RSBlankScreen":
					this.EnableBlankScreen();
					break;
				case "RSLockMouseKeyboard":
					this.SendLockInput();
					break;
				case "RSRemoteStylus":
					// The stylus checks run in order: trial, then ShowRemoteStylus subscription,
					// then the policy feature control, then pen-mode support from the client
					// flags. Each rejection unchecks the menu item. The first two rejections
					// break, while the policy and unsupported-pen rejections return and skip the
					// focus reset.
					if (this._sessionDataModel.IsFeatureTriable(SessionDataModel.TrialFeatureType.RemoteStylus))
					{
						this.ShowTrialMsg(Resources.IDS_TOOLBAR_PEN_MODE);
						((TabRemote)info.ViewModel).RemoteStylusMenu.IsChecked = false;
						break;
					}
					if (!this._sessionDataModel.ShowRemoteStylus)
					{
						this.ShowModalMessageBox(Resources.IDS_MSG_REMOTE_NOT_SUPPORT_STYLUS_TL, Resources.IDS_MSG_REMOTE_STYLUS_NO_SUBSCRIPTION, ModalMsgBoxType.Common, null, null);
						((TabRemote)info.ViewModel).RemoteStylusMenu.IsChecked = false;
						break;
					}
					if (this._sessionDataModel.PolicySrc != null && !this._sessionDataModel.PolicySrc.FeatureControl.RemoteStylus)
					{
						this.ShowModalMessageBox(Resources.IDS_MSG_REMOTE_NOT_SUPPORT_STYLUS_TL, Resources.IDS_MSG_REMOTE_STYLUS_NO_SUBSCRIPTION, ModalMsgBoxType.Common, null, null);
						((TabRemote)info.ViewModel).RemoteStylusMenu.IsChecked = false;
						return;
					}
					else if (this._sessionDataModel.BaseSetting.ClientFlagsObj.IsSupportPenMode == 0)
					{
						this.ShowModalMessageBox(Resources.IDS_MSG_REMOTE_NOT_SUPPORT_STYLUS_TL, Resources.IDS_MSG_REMOTE_NOT_SUPPORT_STYLUS, ModalMsgBoxType.Common, null, null);
						((TabRemote)info.ViewModel).RemoteStylusMenu.IsChecked = false;
						return;
					}
					else
					{
						// An IsSupportPenMode of -1 returns without saving the preference and
						// without unchecking the menu. Any other non-zero value saves the menu's
						// current checked state as the stylus preference.
						if (this._sessionDataModel.BaseSetting.ClientFlagsObj.IsSupportPenMode == -1)
						{
							return;
						}
						this._sessionDataModel.Preference.SetRemoteStylus(((TabRemote)info.ViewModel).RemoteStylusMenu.IsChecked);
						break;
					}
				case "RSRemoteUSBEnable":
				{
					// Both USB-enable commands call EnableDeviceRedirection for this tab. The
					// non-silent one passes true and the silent one passes false.
					TabRemote tabRemote5 = info.ViewModel as TabRemote;
					if (tabRemote5 == null)
					{
						break;
					}
					this.EnableDeviceRedirection(tabRemote5, true);
					break;
				}
				case "RSRemoteUSBEnableSilently":
				{
					TabRemote tabRemote6 = info.ViewModel as TabRemote;
					if (tabRemote6 == null)
					{
						break;
					}
					this.EnableDeviceRedirection(tabRemote6, false);
					break;
				}
				case "RSPasteClipAsKeyboard":
					// When paste-as-keystrokes is enabled, sending is put on the UI thread. When
					// it is disabled, an explanation box is shown instead.
					if (this._sessionCtrl.IsEnablePasteAsKeyStroke())
					{
						AsyncHelper.RunInUIThread(delegate
						{
							this.SendPasteClipAsKeyStrokeCmdMsg(true, false);
						}, 0, DispatcherPriority.Normal);
						break;
					}
					this.ShowModalMessageBox(Resources.IDS_TOOLBAR_ACT_PASTE_CB_KEYS_DISABLED_TTL, Resources.IDS_TOOLBAR_ACT_PASTE_CB_KEYS_DISABLED_DESC, ModalMsgBoxType.Common, null, null);
					break;
				case "ShowSosArListPanel":
					// The AR list side panel is opened or closed through the same ShowSidePanel
					// call, differing only in the second argument.
					await this.ShowSidePanel(tabRemote, true, false, false, true);
					break;
				case "CloseArListSidePanel":
					await this.ShowSidePanel(tabRemote, false, false, false, true);
					break;
				case "ARFlashlight":
				{
					// The flashlight state is read from the menu icon. An icon URI containing
					// "icon_toolbar_ar_flashlight_off" sends 1 and swaps the icon to on and the
					// title to the off action. Any other icon sends 0 and swaps back.
					bool flag2 = tabRemote.SosArFlashlightMenuItem.IconUri.IndexOf("icon_toolbar_ar_flashlight_off") > -1;
					this._sessionCtrl.SendSosArMsg(ArEvent.AR_EVENT_FLASHLIGHT, (uint)(flag2 ? 1 : 0), null);
					tabRemote.SosArFlashlightMenuItem.IconUri = (flag2 ? "icon_toolbar_ar_flashlight_on" : "icon_toolbar_ar_flashlight_off");
					tabRemote.SosArFlashlightMenuItem.Title = (flag2 ? Resources.IDS_TOOLBAR_BTN_FLASHLIGHT_OFF : Resources.IDS_TOOLBAR_BTN_FLASHLIGHT_ON);
					break;
				}
				case "ARPause":
				{
					// The pause state is also read from the icon. When the pause icon is shown, 0
					// is sent and the icon becomes play. Otherwise 1 is sent and the icon returns
					// to pause, with the title swapped to match.
					bool flag3 = tabRemote.SosArPauseDisplayMenuItem.IconUri.IndexOf("icon_toolbar_ar_pause") > -1;
					this._sessionCtrl.SendSosArMsg(ArEvent.AR_EVENT_PAUSE_CAPTURE, (uint)(flag3 ? 0 : 1), null);
					tabRemote.SosArPauseDisplayMenuItem.IconUri = (flag3 ? "icon_toolbar_ar_play" : "icon_toolbar_ar_pause");
					tabRemote.SosArPauseDisplayMenuItem.Title = (flag3 ? Resources.IDS_TOOLBAR_BTN_START_DISPLAY : Resources.IDS_TOOLBAR_BTN_PAUSE_DISPLAY);
					break;
				}
				case "ARSelectObject":
					if (tabRemote != null)
					{
						// The selected AR list item's ID, Type and Index are cast to uint and sent
						// as the object to select. A null tab sends nothing.
						CommandMsgArEvent.DrawObject param = new CommandMsgArEvent.DrawObject
						{
							ID = (uint)tabRemote.ArListSelectedItem.ID,
							Type = (uint)tabRemote.ArListSelectedItem.Type,
							Index = (uint)tabRemote.ArListSelectedItem.Index
						};
						this._sessionCtrl.SendSosArMsg(ArEvent.AR_EVENT_SELECT, 0U, param);
					}
					break;
				case "AREraseAll":
					// Delete messages pick their scope by the second argument: 1 for erase all, 3
					// for mine, 2 for other users, 4 for the selected object, and 0 for undo.
					this._sessionCtrl.SendSosArMsg(ArEvent.AR_EVENT_DELETE, 1U, null);
					break;
				case "AREraseMine":
					this._sessionCtrl.SendSosArMsg(ArEvent.AR_EVENT_DELETE, 3U, null);
					break;
				case "AREraseUsers":
					this._sessionCtrl.SendSosArMsg(ArEvent.AR_EVENT_DELETE, 2U, null);
					break;
				case "AREraseSelected":
					if (tabRemote != null)
					{
						// The local AR list is changed before the delete message goes out, so the
						// list shows the removal even if nothing confirms it.
						tabRemote.ArObjects.Remove(tabRemote.ArListSelectedItem);
					}
					this._sessionCtrl.SendSosArMsg(ArEvent.AR_EVENT_DELETE, 4U, null);
					break;
				case "ARDrawLine":
					// Each draw command stores its tool number in `_sosArDrawType`: 0 arrow, 1
					// line, 2 ellipse, 3 text. It then marks the matching menu entry and sets the
					// draw button's icon and title to the chosen tool.
					this._sosArDrawType = 1U;
					tabRemote.SetArDrawMenu("ARDrawLine");
					tabRemote.SosArDrawMenu.IconUri = "icon_toolbar_ar_draw";
					tabRemote.SosArDrawMenu.Title = Resources.IDS_TOOLBAR_AR_OPT_DRAW;
					break;
				case "ARDrawArrow":
					this._sosArDrawType = 0U;
					tabRemote.SetArDrawMenu("ARDrawArrow");
					tabRemote.SosArDrawMenu.IconUri = "icon_toolbar_ar_arrow";
					tabRemote.SosArDrawMenu.Title = Resources.IDS_TOOLBAR_AR_OPT_DRAW_ARROW;
					break;
				case "ARDrawEllipse":
					this._sosArDrawType = 2U;
					tabRemote.SetArDrawMenu("ARDrawEllipse");
					tabRemote.SosArDrawMenu.IconUri = "icon_toolbar_ar_ellipse";
					tabRemote.SosArDrawMenu.Title = Resources.IDS_TOOLBAR_AR_OPT_DRAW_ELLIPSE;
					break;
				case "ARDrawText":
					this._sosArDrawType = 3U;
					tabRemote.SetArDrawMenu("ARDrawText");
					tabRemote.SosArDrawMenu.IconUri = "icon_toolbar_ar_text";
					tabRemote.SosArDrawMenu.Title = Resources.IDS_TOOLBAR_AR_OPT_DRAW_TEXT;
					break;
				case "ARUndo":
					if (tabRemote != null && tabRemote.ArObjects.Count > 0)
					{
						// Undo drops the last local AR object only when the list has one. The undo
						// delete message is sent even when the list is empty.
						tabRemote.ArObjects.RemoveAt(tabRemote.ArObjects.Count - 1);
					}
					this._sessionCtrl.SendSosArMsg(ArEvent.AR_EVENT_DELETE, 0U, null);
					break;
				case "ResetUserIdleTick":
					// In V3 background mode the idle tick is reset through RequestResetIdleTick.
					// Otherwise an IPC event asks the main process to reset it.
					if (this._sessionDataModel.Preference.IsV3InBackgroundMode)
					{
						this.RequestResetIdleTick();
					}
					else
					{
						this._ipcHandler.Send(IPC_ROLE.SRC_MAIN, IPC_OBJ_EVENT.RESET_USERIDLE_TICK, 0, 0, null, null);
					}
					break;
				case "ShowSQIWarningMsgBox":
				{
					// This first reports to Kibana that the warning bar closed because a dialog is
					// shown instead. The warning-bar state is read before the bar is switched off,
					// and that earlier value is what ShowQIMessage receives.
					this._sessionCtrl.SendKibanaReportQualityIndicator(this.BenchmarkObj.AvgLastBadPingDuration, this.BenchmarkObj.WifiSignal, KIBANA_QUALITY_INDICATOR_WARNINGBAR_CLOSE_REASON.SHOW_DIALOG_INSTEAD);
					WarningBarState state = this._sessionDataModel.Preference.QualityIndicatorSettings.State;
					this.NotifyWarningbarChanged(WarningBarState.Off);
					this.ShowQIMessage(state);
					break;
				}
				case "SosNormalReboot":
					// The two reboot commands differ only in the mode value: 0 for normal reboot,
					// 1 for safe mode.
					this.ProcessSOSReboot(0U);
					break;
				case "SosSafeModeReboot":
					this.ProcessSOSReboot(1U);
					break;
				case "SosSwitchUser":
					this.ProcessSOSSwitchUser();
					break;
				case "SosReconnectAsAdmin":
					this.ProcessSOSReconnectAsAdmin();
					break;
				case "HideToolbar":
				{
					// This looks for the tab whose UIKey matches info.Key. If info is null, the
					// first tab in the collection is used. Each failed cast in the chain stops the
					// search. On success, the tab's show-toolbar button model is set up and shown
					// as a floating layer in its parent window.
					using (IEnumerator<ITabBase> enumerator2 = this.Tabs.GetTabCollection<ITabBase>(null).GetEnumerator())
					{
						while (enumerator2.MoveNext())
						{
							ITabBase tabBase = enumerator2.Current;
							if (info == null || info.Key == tabBase.UIKey)
							{
								IStandAloneWndModel standAloneWndModel = tabBase as IStandAloneWndModel;
								if (standAloneWndModel == null)
								{
									break;
								}
								INonBlockingViewNotification nonBlockingViewNotification = standAloneWndModel.ParentWindow as INonBlockingViewNotification;
								if (nonBlockingViewNotification == null)
								{
									break;
								}
								TabWithToolbar tabWithToolbar = tabBase as TabWithToolbar;
								if (tabWithToolbar == null)
								{
									break;
								}
								tabWithToolbar.ShowToolbarButtonViewModel.TabUIKey = tabBase.UIKey;
								tabWithToolbar.ShowToolbarButtonViewModel.MessageBoxClick = this.MessageBoxClick;
								OneButtonPanelViewModel showToolbarButtonViewModel = tabWithToolbar.ShowToolbarButtonViewModel;
								FloatingLayer showToolbarButton = FloatingLayer.ShowToolbarButton;
								showToolbarButtonViewModel.LayerName = showToolbarButton.ToString();
								tabWithToolbar.ShowToolbarButtonViewModel.ButtonToolTip = Resources.IDS_TOOLBAR_SHOW;
								tabWithToolbar.ShowToolbarButtonViewModel.CloseUponClick = false;
								nonBlockingViewNotification.ShowFloatingLayer(tabWithToolbar.ShowToolbarButtonViewModel);
								// Full-screen state is read from the tab's full-screen menu icon.
								// When the end-full-screen icon is showing, the video border
								// margin is set to zero.
								if (tabRemote.FullScreenMenuItem.IconUri.IndexOf("icon_toolbar_end_full_screen") > -1)
								{
									tabRemote.VideoBorderMargin = new Thickness(0.0, 0.0, 0.0, 0.0);
								}
								break;
							}
						}
					}
					break;
				}
				case "RSSwitchKeyboardMap":
					// The keyboard-map preference is written once and then pushed to every remote
					// tab, so all of them switch together.
					this._sessionDataModel.Preference.KeyboardMapping2 = false;
					this.Tabs.IterateTabAndDo<TabRemote>(delegate(TabRemote tabVM)
					{
						tabVM.OnSwitchKeyboardMap(false);
					});
					break;
				case "RSSwitchKeyboardMap2":
					this._sessionDataModel.Preference.KeyboardMapping2 = true;
					this.Tabs.IterateTabAndDo<TabRemote>(delegate(TabRemote tabVM)
					{
						tabVM.OnSwitchKeyboardMap(true);
					});
					break;
				case "RSAudioQualityMute":
				{
					// The menu item's checked state is taken as the new mute value. It is saved in
					// preferences, sent to the session, and then every remote tab redraws its
					// audio menu from the saved settings.
					ToolMenuItem toolMenuItem7 = ToolMenuItem.FindWithModelName(tabRemote.ToolMenuRight, "AudioQualityMute");
					if (toolMenuItem7 == null)
					{
						CLogger.LOG_INFO(ModuleName, "cannot find AudioQualityMuteMenu", Array.Empty<object>());
						break;
					}
					bool isChecked = toolMenuItem7.IsChecked;
					this._sessionDataModel.Preference.AudioQualitySettings.isMute = isChecked;
					this._sessionCtrl.SendAudioQualityMute(isChecked);
					this.Tabs.IterateTabAndDo<TabRemote>(delegate(TabRemote tabVM)
					{
						tabVM.SetAudioQualityMenu(false, this._sessionDataModel.Preference.AudioQualitySettings);
					});
					break;
				}
				case "RSAudioQuality":
				{
					// The first checked child of the audio quality menu is the requested quality.
					// Before it is evaluated, this tab's menu is redrawn from the stored settings.
					ToolMenuItem toolMenuItem8 = ToolMenuItem.FindWithModelName(tabRemote.ToolMenuRight, "AudioQualityMenu");
					if (toolMenuItem8 == null)
					{
						CLogger.LOG_INFO(ModuleName, "cannot find AudioQualityMenu", Array.Empty<object>());
						break;
					}
					ToolMenuItem toolMenuItem9 = null;
					using (IEnumerator<ToolMenuItem> enumerator = toolMenuItem8.Children.GetEnumerator())
					{
						while (enumerator.MoveNext())
						{
							ToolMenuItem toolMenuItem10 = enumerator.Current;
							if (toolMenuItem10.IsChecked)
							{
								toolMenuItem9 = toolMenuItem10;
								break;
							}
						}
					}
					if (tabRemote != null)
					{
						tabRemote.SetAudioQualityMenu(true, this._sessionDataModel.Preference.AudioQualitySettings);
					}
					if (toolMenuItem9 != null && this._sessionCtrl != null)
					{
						string msgString_caption = string.Empty;
						// Model names map to options. Any unknown name falls back to MEDIUM. The
						// caption is filled only for HIGH and the two ultra-high options, because
						// only those reach the trial message.
						AudioQualityOption audioQualityOption = AudioQualityOption.MEDIUM;
						string modelName = toolMenuItem9.ModelName;
						if (!(modelName == "AudioQualityUltraHigh1"))
						{
							if (!(modelName == "AudioQualityUltraHigh2"))
							{
								if (!(modelName == "AudioQualityHigh"))
								{
									if (!(modelName == "AudioQualityMedium"))
									{
										if (modelName == "AudioQualityLow")
										{
											audioQualityOption = AudioQualityOption.LOW;
										}
									}
									else
									{
										audioQualityOption = AudioQualityOption.MEDIUM;
									}
								}
								else
								{
									audioQualityOption = AudioQualityOption.HIGH;
									msgString_caption = toolMenuItem9.Title;
								}
							}
							else
							{
								audioQualityOption = AudioQualityOption.ULTRAHIGH_256K;
								msgString_caption = toolMenuItem9.Title;
							}
						}
						else
						{
							audioQualityOption = AudioQualityOption.ULTRAHIGH_384K;
							msgString_caption = toolMenuItem9.Title;
						}
						// A request above the session's current audio option is refused. HIGH
						// checks the AudioHigh trial, and any option whose numeric value exceeds 2
						// checks the AudioUltraHigh384 trial. A triable option shows the trial
						// message; otherwise a no-subscription box is shown. Nothing is switched
						// either way.
						if (audioQualityOption > this._sessionDataModel.GetAudioQualityOption())
						{
							bool flag4 = false;
							if (audioQualityOption == AudioQualityOption.HIGH && this._sessionDataModel.IsFeatureTriable(SessionDataModel.TrialFeatureType.AudioHigh))
							{
								flag4 = true;
							}
							else if ((int)audioQualityOption > 2 && this._sessionDataModel.IsFeatureTriable(SessionDataModel.TrialFeatureType.AudioUltraHigh384))
							{
								flag4 = true;
							}
							if (flag4)
							{
								this.ShowTrialMsg(Resources.IDS_MSG_OPTION_LIMITED_BY_POLICY_AUDIO_QUALITY_TTL + " - " + msgString_caption);
							}
							else
							{
								string audioQualityMessageCaptionString = this.GetAudioQualityMessageCaptionString(audioQualityOption);
								string translatedMsg = Resources.IDS_COMMON_NO_SUBSCRIPTION;
								this.ShowModalMessageBox(audioQualityMessageCaptionString, translatedMsg, ModalMsgBoxType.Common, null, null);
							}
							break;
						}
						// If session policy does not allow the option, the preference is reset to
						// MEDIUM, the menu is redrawn, and the method returns before the focus
						// reset.
						if (!this._sessionDataModel.IsSessionSupportMaxAudio(audioQualityOption))
						{
							CLogger.LOG_INFO(ModuleName, string.Format("Change audio quality - ({0}) Failed due to policy limitation.", audioQualityOption), Array.Empty<object>());
							this.ShowModalMessageBox(Resources.IDS_MSG_OPTION_LIMITED_BY_POLICY_AUDIO_QUALITY_TTL, Resources.IDS_MSG_OPTION_LIMITED_BY_POLICY_DESC, ModalMsgBoxType.Common, null, null);
							this._sessionDataModel.Preference.AudioQualitySettings.qualityOption = AudioQualityOption.MEDIUM;
							tabRemote.SetAudioQualityMenu(true, this._sessionDataModel.Preference.AudioQualitySettings);
							return;
						}
						// A failed switch is only logged. The preference and menu are left as they
						// are.
						ERROR_RESULT eerror_RESULT3 = this._sessionCtrl.SwitchAudioQuality(audioQualityOption);
						if (eerror_RESULT3 != ERROR_RESULT.ERROR_SUCCESS)
						{
							CLogger.LOG_ERR(ModuleName, "Switch audio quality failed({0})", new object[]
							{
								(int)eerror_RESULT3
							});
						}
					}
					break;
				}
				case "ShrinkRootGrid":
					// These two grid commands pass a fixed command name on to the UI path for this
					// tab.
					this.UICommandAction(info.Key, "ShrinkRootGrid");
					break;
				case "RestoreRootGrid":
					this.UICommandAction(info.Key, "RestoreRootGrid");
					break;
				case "ShowFTProgress":
				{
					// When no file transfer helper exists, the progress dialog defaults to
					// download direction. The helper, if present, is given the dialog model as its
					// progress renderer. The dialog is then shown over every file transfer tab.
					FTProgressDialogViewModel ftpdVM = new FTProgressDialogViewModel();
					ftpdVM.LayerName = RemoteTask.LayerNameProgressDialog;
					Sessions.FTC.FileTransferHelper fileTransferHelper = this._fileTransferHelper;
					bool? flag5;
					if (fileTransferHelper == null)
					{
						flag5 = null;
					}
					else
					{
						flag5 = new bool?(fileTransferHelper.IsDownload);
					}
					ftpdVM.IsDownload = (flag5 ?? true);
					ftpdVM.MessageBoxClick += this.MessageBoxClick;
					ftpdVM.CloseUponClick = false;
					Sessions.FTC.FileTransferHelper fileTransferHelper2 = this._fileTransferHelper;
					if (fileTransferHelper2 != null)
					{
						fileTransferHelper2.SetProgressUIRenderer(ftpdVM);
					}
					this.Tabs.IterateTabAndDo<TabFileTransfer>(delegate(TabFileTransfer tabVM)
					{
						IStandAloneWndModel standAloneWndModel3 = tabVM;
						if (standAloneWndModel3 != null)
						{
							INotification notification3 = standAloneWndModel3.ParentWindow as INotification;
							if (notification3 != null)
							{
								notification3.ShowNotification(NotificationType.FullPageWithTranslucentBackground, ftpdVM);
							}
						}
					});
					break;
				}
				case "HideFTProgress":
					// Hiding finds the dialog by the same layer name used when showing it, in
					// every file transfer tab.
					this.Tabs.IterateTabAndDo<TabFileTransfer>(delegate(TabFileTransfer tabVM)
					{
						IStandAloneWndModel standAloneWndModel2 = tabVM;
						if (standAloneWndModel2 != null)
						{
							INotification notification2 = standAloneWndModel2.ParentWindow as INotification;
							if (notification2 != null)
							{
								notification2.HideNotification(RemoteTask.LayerNameProgressDialog);
							}
						}
					});
					break;
				case "RSBack":
					this.SendControlMsg(new ControlMsg
					{
						type = 66U,
						wparam = (uint)this._sessionDataModel.BaseSetting.SrsDevType,
						lparam = 2U
					}, 4294967280U);
					break;
				case "RSHome":
					this.SendControlMsg(new ControlMsg
					{
						type = 66U,
						wparam = (uint)this._sessionDataModel.BaseSetting.SrsDevType,
						lparam = 1U
					}, 4294967280U);
					break;
				case "RSMenu":
					this.SendControlMsg(new ControlMsg
					{
						type = 66U,
						wparam = (uint)this._sessionDataModel.BaseSetting.SrsDevType,
						lparam = 4U
					}, 4294967280U);
					break;
				case "StopFileManager":
					if (this._fileManager != null)
					{
						// Only the callback is detached. The file manager object itself stays
						// assigned.
						this._fileManager.OnFMCallback = null;
					}
					break;
				case "SendSessionNote":
					// The three send commands differ in two flags: SendSessionNoteSilently passes
					// true as the first, and SendSessionNoteAndKeepOpen passes true as the second.
					await this.SendSessionNotesAndRecoverUI(tabRemote, false, false);
					break;
				case "SendSessionNoteAndKeepOpen":
					await this.SendSessionNotesAndRecoverUI(tabRemote, false, true);
					break;
				case "SendSessionNoteSilently":
					await this.SendSessionNotesAndRecoverUI(tabRemote, true, false);
					break;
				case "SwitchSessionNotePanel":
					await this.ShowSessionNote(tabRemote, false, false, true);
					break;
				case "ShowSessionNotePanel":
					await this.ShowSessionNote(tabRemote, true, false, true);
					break;
				case "ShowSessionNotePanelWithMask":
				{
					// While the session is still live, the server is closed, a Closed status is
					// sent, and the tab's SessionClosed handler is called. Only then is the notes
					// panel shown with its mask. Outside a live session, the panel is shown
					// directly.
					if (this._sessionDataModel.SessionState == SESSION_STATE.STATE_IN_SESSION)
					{
						SessionCtrl sessionCtrl = this._sessionCtrl;
						if (sessionCtrl != null)
						{
							sessionCtrl.CloseServer();
						}
						this.NotifySessionStatusChange(SessionStatus.Closed);
						Action<BgTask> sessionClosed = tabRemote?.SessionClosed;
						if (sessionClosed != null)
						{
							sessionClosed(this);
						}
					}
					await this.ShowSessionNote(tabRemote, true, true, true);
					break;
				}
				case "RSAndroidLightUp":
					// Mobile control value 6 is sent for the device type, and the log records 1 on
					// success and 0 on any other result.
					CLogger.LOG_INFO(ModuleName, "{0} [Action] Android light up screen...{1}", new object[]
					{
						this._sessionDataModel.DumpLogPrefix,
						(this._sessionCtrl.SendMobileCtrlMsg((uint)this._sessionDataModel.BaseSetting.SrsDevType, 6U) == ERROR_RESULT.ERROR_SUCCESS) ? 1 : 0
					});
					break;
				case "URILaunchRemoteSession":
					// Only the first remote tab found is brought to the front.
					foreach (ITabBase tabBase2 in this.Tabs.GetTabCollection<TabRemote>(null))
					{
						if (tabBase2 is TabRemote)
						{
							this.RequestSetWindowState(tabBase2.UIKey, WinState.BringToFront);
							break;
						}
					}
					break;
				case "ShowMessage":
				{
					IUIAlert iuialert = info.ViewModel as IUIAlert;
					if (iuialert == null)
					{
						break;
					}
					// The alert text is cleared after the box is shown, so the view model no
					// longer holds that message.
					this.ShowModalMessageBox(iuialert.AlertCaption, iuialert.AlertMessage, iuialert.AlertMsgBoxType, null, info.ViewModel);
					iuialert.AlertMessage = "";
					break;
				}
				case "closeperformancestatuswindow":
				{
					// The performance window is looked up asynchronously and closed only if one is
					// returned.
					BaseAttachableWnd baseAttachableWnd = await this.GetPerformanceStatusWindow();
					if (baseAttachableWnd != null)
					{
						baseAttachableWnd.Close();
					}
					break;
				}
				case "RSKBSelronoShortcut":
					// These keyboard commands each flip one boolean preference and send nothing
					// further from here.
					this._sessionDataModel.Preference.EnableKbValronixShortcut = !this._sessionDataModel.Preference.EnableKbValronixShortcut;
					break;
				case "RSKBSystemShortcut":
					this._sessionDataModel.Preference.EnablekbSystShortcut = !this._sessionDataModel.Preference.EnablekbSystShortcut;
					break;
				case "RSKBReleasingShortcut":
					this._sessionDataModel.Preference.EnablekbReleasingShortcut = !this._sessionDataModel.Preference.EnablekbReleasingShortcut;
					break;
				case "RSKBRemapCtrlShortcut":
					this._sessionDataModel.Preference.RemapCtrlKey = !this._sessionDataModel.Preference.RemapCtrlKey;
					break;
				case "RSClipboardSyncUpstream":
					this._sessionDataModel.Preference.ClipboardSyncUpstream = !this._sessionDataModel.Preference.ClipboardSyncUpstream;
					// After either clipboard direction is toggled, the clipboard sync menu is
					// recomputed from both preferences.
					this.DetermineClipboardTextSyncMenu();
					break;
				case "RSClipboardSyncDownstream":
					this._sessionDataModel.Preference.ClipboardSyncDownstream = !this._sessionDataModel.Preference.ClipboardSyncDownstream;
					this.DetermineClipboardTextSyncMenu();
					break;
				case "RSVoiceCallStart":
					CLogger.LOG_INFO(ModuleName, "send command msg for voice call", Array.Empty<object>());
					this.StartVoiceChat(tabRemote, true);
					break;
				case "VoiceCallClick":
					this.Tabs.IterateTabAndDo<TabRemote>(delegate(TabRemote tabVM)
					{
						// Each remote tab's voice-call panel visibility is flipped, and the
						// tooltip is then chosen from the new visibility.
						tabVM.ShowVoiceCallView = ((tabVM.ShowVoiceCallView == Visibility.Visible) ? Visibility.Collapsed : Visibility.Visible);
						tabVM.VoiceCallTips = ((tabVM.ShowVoiceCallView == Visibility.Visible) ? "Hide Voice Call Panel" : "Show Voice Call Panel");
					});
					break;
				case "VoiceCallMuteMic":
					this.MuteVoiceCallMic();
					break;
				case "VoiceCallMutePlayer":
					this.MuteVoiceCallAudio();
					break;
				case "VoiceCallStop":
					this.StopVoiceCall(true, VOICE_CHAT_REASON.USER_DEMAND);
					break;
				case "RSShareMyDesktop":
				{
					SessionCtrl sessionCtrl2 = this._sessionCtrl;
					if (sessionCtrl2 != null)
					{
						// The desktop-sharing feature flag is reported before sharing starts. A
						// null session control skips the report but sharing still goes ahead.
						sessionCtrl2.UpdateKibanaFeatureFlag(KIBANA_FEATURE_ID.SHARE_MY_DESKTOP, 1);
					}
					this.DoShareScreen();
					break;
				}
				case "windowminimized":
					// These window and status commands map one-to-one onto a window-state request
					// or a session status notification.
					this.RequestSetWindowState(info.Key, WinState.Minimize);
					break;
				case "updatemenusessionwndonline":
					this.NotifySessionStatusChange(SessionStatus.Online);
					break;
				case "updatemenusessionwndoffline":
					this.NotifySessionStatusChange(SessionStatus.Offline);
					break;
				case "updatemenusessionwndopened":
					this.NotifySessionStatusChange(SessionStatus.Opened);
					break;
				case "updatemenusessionwndclosed":
					this.NotifySessionStatusChange(SessionStatus.Closed);
					break;
				case "RSAutoLoginCancel":
				case "RSAutoLoginConfirm":
				{
					// Both auto-login commands hide the prompt, but only the confirm command
					// starts the login.
					TabRemote tabRemote2 = info.ViewModel as TabRemote;
					if (tabRemote2 != null)
					{
						tabRemote2.ShowAutoLogin = Visibility.Collapsed;
					}
					if (cmd == "RSAutoLoginConfirm")
					{
						this._sessionCtrl.DoAutoLogin();
					}
					break;
				}
				case "DeviceRedirectionOK":
				{
					TabRemote tabRemote4 = info.ViewModel as TabRemote;
					if (tabRemote4 != null)
					{
						tabRemote4.ShowRemoteUsbUI = Visibility.Collapsed;
					}
					break;
				}
				case "DeviceRedirectionAttach":
				case "DeviceRedirectionDetach":
				{
					// The USB panel's picked device; the streamer's answer moves it to the other
					// list (RemoteUsbRedirectChange).
					bool detach = cmd == "DeviceRedirectionDetach";
					// Detach takes the selection from the remote device list, and attach takes it
					// from the local list. A null tab or no selection sends nothing.
					DeviceItem deviceItem = tabRemote?.GetRemoteUsbSelectItem(detach ? this.RemoteDevices : this.LocalDevices);
					if (deviceItem != null)
					{
						await this.SendRemoteUsbAttach(deviceItem.HardwareId, detach);
					}
					break;
				}
				case "ShowChatPopup":
				{
					// A chat menu that is already open stops the popup. A null tab counts as not
					// open here, and the cast that follows then stops it.
					if (tabRemote?.ChatMenu?.IsOpened ?? false)
					{
						break;
					}
					IStandAloneWndModel standAloneWndModel = tabRemote;
					if (standAloneWndModel == null)
					{
						break;
					}
					INotification notification = standAloneWndModel.ParentWindow as INotification;
					if (notification == null)
					{
						break;
					}
					await notification.ShowNotification(NotificationType.PopupDialog, this.ChatVM);
					break;
				}
				case "ToolbarDisConn":
					// Disconnecting goes through the permission check with "closetab" instead of
					// closing the tab directly.
					this.GetPermission(info.ViewModel, "closetab");
					break;
				}
				// Focus returns to the remote desktop after any case that breaks, and also for
				// unknown commands. The null-conditional calls skip this when there is no remote
				// tab or no delegate set.
				tabRemote?.SetFocusOnRemoteDesktop?.Invoke();
			}
		}
	}
}
