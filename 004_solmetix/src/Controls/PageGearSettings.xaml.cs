/*
 * Code-behind for a computer settings page with a computer-info panel and a connection-options
 * panel. It edits the display name and note in place and sends button actions to
 * GearSettingsViewModel.CommandAction as string commands. On load it builds the QUIC
 * incompatibility text around a learn-more link. It also gives the view model callbacks for
 * starting and cancelling edits, loading indicators, layout mode and theme refresh, so the view
 * model can drive this view. Old name and note values are kept in fields so a cancel can restore
 * them. A placeholder adorner is attached to the note box on a resize that is wide enough.
 */
using System;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Navigation;
using solmetix.definitions;
using solmetix.Log;
using solmetix.ViewModel;

namespace solmetix.Controls;

/// <summary>
/// PageGearSettings.xaml 的互動邏輯
/// </summary>
public partial class PageGearSettings : UserControl, ILogSource
{
    /// <summary>
    /// Set in OnLoaded and stays null if DataContext is not a GearSettingsViewModel, which is why
    /// most handlers check it first.
    /// </summary>
    GearSettingsViewModel? _DataContext = null;
    /// <summary>
    /// Note value captured when note editing starts; CancelEditingNote writes it back.
    /// </summary>
    string _noteOld = string.Empty;
    /// <summary>
    /// Name captured by StartEditingSrsName; it is written back on cancel, or on confirm when the
    /// edited name is empty.
    /// </summary>
    string _nameOld = string.Empty;
    /// <summary>
    /// Created at most once by OnSizeChanged, since creation only happens while it is null;
    /// TextBoxNote_TextChanged asks it to redraw.
    /// </summary>
    common.Controls.Adorners.PlaceholderAdorner _adornerPlaceholder;

    public string ModuleName => "GearSettings";

    public PageGearSettings()
    {
        InitializeComponent();
        this.Loaded += OnLoaded;
        this.SizeChanged += OnSizeChanged;
    }

    /// <summary>
    /// The handler is never removed, so it runs on every Loaded event. The ??= assignments keep
    /// callbacks that are already set, while OnThemeRefresh is overwritten each time.
    /// </summary>
    private async void OnLoaded(object sender, RoutedEventArgs args)
    {
        if (this.DataContext is GearSettingsViewModel dc)
        {
            _DataContext = dc;

            // Splits the resource text at its {0} marker, so the link sits where the marker was:
            // "A {0} B" gives "A ", the link, then " B". Text without the marker yields one part,
            // and the link then goes at the end.
            string[] URLparts = Properties.Resources.IDS_SRVSET_QUIC_INCOMPATIBLE_SRS.Split(new string[] { "{0}" }, StringSplitOptions.None);
            Hyperlink URLLearnMore = new Hyperlink(new Run(Properties.Resources.IDS_COMMON_LEARN_MORE)) { NavigateUri = new Uri(Consts.URL_QUIC_LEARN_MORE), };
            URLLearnMore.RequestNavigate += Link_RequestNavigate;

            // Cleared first so a repeated Loaded rebuilds the text instead of appending a second
            // copy of it and the link.
            TextBlockQuicIncompatible.Inlines.Clear();
            if (URLparts.Length > 0) TextBlockQuicIncompatible.Inlines.Add(new Run(URLparts[0]));
            TextBlockQuicIncompatible.Inlines.Add(URLLearnMore);
            if (URLparts.Length > 1) TextBlockQuicIncompatible.Inlines.Add(new Run(URLparts[1]));

            _DataContext.OnEditSrsName ??= StartEditingSrsName;
            _DataContext.OnCancelEditingSrsName ??= CancelEditingSrsName;
            _DataContext.OnCancelEditingNote ??= CancelEditingNote;
            _DataContext.OnShowLoading ??= ShowLoading;
            _DataContext.OnSetMode ??= SetMode;
            _DataContext.OnShowUpgradeLoading ??= ShowUpgradeLoading;
            _DataContext.OnThemeRefresh = RefreshTheme;

            SetPlaceHolder4Note();
        }
    }

    private void OnSizeChanged(object sender, SizeChangedEventArgs args)
    {
        if (_adornerPlaceholder == null)
        {
            // The placeholder is attached once, only after the width first reaches 322, the view
            // model is set and the adorner layer exists; until then no hint is drawn on the note.
            if (args.NewSize.Width >= 322 && _DataContext is not null)
            {
                // GetAdornerLayer returns null when no adorner layer exists above the note box;
                // the field then stays null and the next resize tries again.
                var layer = AdornerLayer.GetAdornerLayer(TextBoxNote);
                if (layer != null)
                {
                    _adornerPlaceholder = new common.Controls.Adorners.PlaceholderAdorner(TextBoxNote, _DataContext.TipsNotePlaceHolder);
                    layer.Add(_adornerPlaceholder);
                }
            }
        }
    }

    private void Link_RequestNavigate(object sender, RequestNavigateEventArgs args)
    {
        // UseShellExecute makes the system open the URI with its registered handler instead of
        // treating it as an executable path.
        Process.Start(new ProcessStartInfo(args.Uri.ToString()) { UseShellExecute = true });
    }

    /// <summary>
    /// The tab is selected only for an in-range index, but the panel choice ignores the range. Zero
    /// or any negative value, such as -1 when nothing is selected, shows computer info; any value
    /// above zero shows connection options.
    /// </summary>
    void SwitchPage(int index)
    {
        if (index >= 0 && index < TabCtrl.Items.Count)
        {
            TabCtrl.SelectedIndex = index;
        }

        if (index <= 0)
        {
            PanelConnectionOptions.Visibility = Visibility.Hidden;
            PanelComputerInfo.Visibility = Visibility.Visible;
        }
        else
        {
            PanelComputerInfo.Visibility = Visibility.Hidden;
            PanelConnectionOptions.Visibility = Visibility.Visible;
        }
    }

    /// <summary>
    /// Out-of-range indexes and items that are not a TabItem are ignored.
    /// </summary>
    void EnablePage(int index, bool enable)
    {
        if (index >= 0 && index < TabCtrl.Items.Count)
        {
            if (TabCtrl.Items[index] is TabItem tab)
            {
                tab.IsEnabled = enable;
            }
        }
    }

    private void TextBlockComputerInfo_MouseLeftButtonDown(object sender, MouseButtonEventArgs args)
    {
        SwitchPage(0);
    }

    private void TextBlockConnectionOptions_MouseLeftButtonDown(object sender, MouseButtonEventArgs args)
    {
        SwitchPage(1);
    }

    /// <summary>
    /// Dispatches on the button's Name string, so a button renamed in XAML without a matching case
    /// falls to the default branch and is only logged.
    /// </summary>
    private void ButtonClick(object sender, RoutedEventArgs args)
    {
        if (sender is IconButton button)
        {
            switch (button.Name)
            {
                case "ButtonUpgrade":
                    break;

                case "ButtonEditName":
                    StartEditingSrsName();
                    break;

                case "ButtonCancelName":
                    CancelEditingSrsName();
                    break;

                case "ButtonConfirmName":
                    // Confirm reuses the cancel path with save set to true.
                    CancelEditingSrsName(true);
                    break;

                case "ButtonClearOsc":
                    _DataContext?.CommandAction.Execute("ClearOsc");
                    break;

                case "ButtonDeleteComputer":
                    _DataContext?.CommandAction.Execute("DeleteStreamer");
                    break;

                case "ButtonRestartStreamer":
                    if (_DataContext is not null)
                    {
                        // The three restart buttons all issue RestartStreamer and differ only in
                        // the LastRestartMode set just before it: 1 for restart streamer, 2 for
                        // normal reboot, 3 for reboot to safe mode.
                        _DataContext.LastRestartMode = 1;
                        _DataContext.CommandAction.Execute("RestartStreamer");
                    }
                    break;


                case "ButtonNormalReboot":
                    if (_DataContext is not null)
                    {
                        _DataContext.LastRestartMode = 2;
                        _DataContext.CommandAction.Execute("RestartStreamer");
                    }
                    break;

                case "ButtonRebootToSafeMode":
                    if (_DataContext is not null)
                    {
                        _DataContext.LastRestartMode = 3;
                        _DataContext.CommandAction.Execute("RestartStreamer");
                    }
                    break;

                case "ButtonEditNote":
                    if (_DataContext is not null)
                    {
                        // Keeps the note for a later cancel and clears the view model's
                        // placeholder text; SetPlaceHolder4Note puts the hint back on confirm or
                        // cancel.
                        _noteOld = _DataContext?.Note;
                        _DataContext.TipsNotePlaceHolder = string.Empty;
                    }
                    TextBoxNote.IsReadOnly = false;
                    BorderNote.BorderThickness = new Thickness(1);
                    ButtonEditNote.Visibility = Visibility.Hidden;
                    ButtonCancelNote.Visibility = Visibility.Visible;
                    ButtonConfirmNote.Visibility = Visibility.Visible;
                    break;

                case "ButtonConfirmNote":
                    // Sends UpdateSrsNote with the note as bound now, then returns the box to the
                    // same read-only look CancelEditingNote sets, but without restoring the text.
                    _DataContext?.CommandAction.Execute("UpdateSrsNote");
                    SetPlaceHolder4Note();
                    TextBoxNote.IsReadOnly = true;
                    BorderNote.BorderThickness = new Thickness(0);
                    ButtonEditNote.Visibility = Visibility.Visible;
                    ButtonCancelNote.Visibility = Visibility.Hidden;
                    ButtonConfirmNote.Visibility = Visibility.Hidden;
                    break;

                case "ButtonCancelNote":
                    CancelEditingNote();
                    break;

                case "ButtonAssignGroup":
                    _DataContext?.CommandAction.Execute("AssignGroup");
                    break;

                default:
                    CLogger.LOG_ERR(ModuleName, "{0} was pressed. What is it?", button.Name);
                    break;
            }
        }
    }

    private void TabButton_Click(object sender, RoutedEventArgs args)
    {
        if (sender is StandardButton button)
        {
            switch (button.Name)
            {
                case "ButtonComputerInfo":
                    PanelComputerInfo.Visibility = Visibility.Visible;
                    PanelConnectionOptions.Visibility = Visibility.Hidden;
                    break;

                case "ButtonConnectionOptions":
                    PanelComputerInfo.Visibility = Visibility.Hidden;
                    PanelConnectionOptions.Visibility = Visibility.Visible;
                    break;
            }
        }
    }

    /// <summary>
    /// While the box is editable, Return inserts a carriage return at the caret and moves the caret
    /// past it: "ab" with the caret at 1 becomes "a\rb" with the caret at 2. For empty text the
    /// caret is 0, so appending gives the same result.
    /// </summary>
    private void TextBoxNote_PreviewKeyDown(object sender, KeyEventArgs args)
    {
        if (args.Key == Key.Return)
        {
            var textBox = TextBoxNote;
            if (!textBox.IsReadOnly)
            {
                var pos = textBox.CaretIndex;
                if (string.IsNullOrEmpty(textBox.Text))
                {
                    textBox.Text += '\r';
                }
                else
                {
                    textBox.Text = textBox.Text.Insert(pos, "\r");
                }
                textBox.CaretIndex = pos + 1;
            }
        }
    }

    private void TextBoxNote_TextChanged(object sender, TextChangedEventArgs args)
    {
        // Caps the note at 256 characters by cutting the end, e.g. a paste that makes 260
        // characters loses the last 4. Setting Text here raises TextChanged again, but that pass
        // finds the length within the limit and stops.
        var maxLen = 256;
        var textBox = TextBoxNote;
        if (textBox.Text.Length > maxLen)
        {
            var caret = textBox.CaretIndex;
            textBox.Text = textBox.Text.Substring(0, maxLen);
            textBox.CaretIndex = caret;
        }
        // Null-conditional because the adorner exists only after a wide enough resize.
        _adornerPlaceholder?.InvalidateVisual();
    }

    private void ButtonFavorite_Click(object sender, RoutedEventArgs args)
    {
        if (sender is TwoStateIconButton button)
        {
            if (_DataContext is not null)
            {
                string uuid = _DataContext.UUID;
                _DataContext.CommandAction.Execute("UserPreference");
            }
        }
    }

    private void btnCloseGearInfo_Click(object sender, RoutedEventArgs args)
    {
        _DataContext?.CommandAction.Execute("Close");
    }

    private void RefreshAnimation(bool play)
    {
        if (play)
        {
            LoadingControl.Visibility = Visibility.Visible;
            LoadingControl.Start();
        }
        else
        {
            LoadingControl.Visibility = Visibility.Hidden;
            LoadingControl.Stop();
        }
    }

    /// <summary>
    /// Restores the note hint resource at load and whenever note editing ends.
    /// </summary>
    private void SetPlaceHolder4Note()
    {
        _DataContext.TipsNotePlaceHolder = Properties.Resources.IDS_EDIT_NOTE_HINT;
    }

    /// <summary>
    /// Also handed to the view model as OnEditSrsName, so renaming can start from the view model as
    /// well as from ButtonEditName. The rename menu stays disabled until CancelEditingSrsName
    /// re-enables it.
    /// </summary>
    private void StartEditingSrsName()
    {
        if (_DataContext is not null)
        {
            _nameOld = _DataContext.Name;

            // 禁用 Rename 選項
            _DataContext.EditSrsNameMenu.IsEnabled = false;
        }

        // FindResource throws if the key is missing, while the indexer on the next line just gives
        // null.
        BorderDisplayName.BorderBrush = new SolidColorBrush((Color)Application.Current.FindResource("Gear.Edit.Border.Color"));
        BorderDisplayName.Background = Application.Current.Resources["TextField.Background"] as SolidColorBrush;
        TextBoxDisplayName.IsReadOnly = false;
        DisplayNameView.Visibility = Visibility.Hidden;
        DisplayNameEdit.Visibility = Visibility.Visible;
    }

    /// <summary>
    /// Cancel (save false) always restores the saved name. Confirm (save true) keeps a non-empty
    /// edit and issues RenameSrs, but puts back the old name if the edit was emptied. Both paths
    /// re-enable the rename menu and return to the transparent read-only view.
    /// </summary>
    private void CancelEditingSrsName(bool save = false)
    {
        if (_DataContext is not null)
        {
            if (save)
            {
                if (string.IsNullOrEmpty(_DataContext.Name))
                {
                    _DataContext.Name = _nameOld;
                }
                else
                {
                    _DataContext.CommandAction.Execute("RenameSrs");
                }
            }
            else
            {
                _DataContext.Name = _nameOld;
            }

            // 啟用 Rename 選項
            if (_DataContext.EditSrsNameMenu is not null)
            {
                _DataContext.EditSrsNameMenu.IsEnabled = true;
            }
        }

        BorderDisplayName.BorderBrush = new SolidColorBrush(Colors.Transparent);
        BorderDisplayName.Background = new SolidColorBrush(Colors.Transparent);
        TextBoxDisplayName.IsReadOnly = true;
        DisplayNameView.Visibility = Visibility.Visible;
        DisplayNameEdit.Visibility = Visibility.Hidden;
    }

    private void CancelEditingNote()
    {
        if (_DataContext is not null) _DataContext.Note = _noteOld;

        SetPlaceHolder4Note();
        TextBoxNote.IsReadOnly = true;
        BorderNote.BorderThickness = new Thickness(0);
        ButtonEditNote.Visibility = Visibility.Visible;
        ButtonCancelNote.Visibility = Visibility.Hidden;
        ButtonConfirmNote.Visibility = Visibility.Hidden;
    }

    /// <summary>
    /// Disables the whole content grid while the spinner runs, so the page takes no input during
    /// loading.
    /// </summary>
    public void ShowLoading(bool show)
    {
        if (show)
        {
            ContentGrid.IsEnabled = false;
            LoadingControl.Visibility = Visibility.Visible;
            LoadingControl.Start();
        }
        else
        {
            ContentGrid.IsEnabled = true;
            LoadingControl.Visibility = Visibility.Hidden;
            LoadingControl.Stop();
        }
    }

    public void RefreshTheme()
    {
        if (_DataContext is not null)
        {
            _DataContext.InvalidateMenuIcons();
        }
    }

    private void TabControl_SelectionChanged(object sender, SelectionChangedEventArgs args)
    {
        if (sender is TabControl tab)
        {
            SwitchPage(tab.SelectedIndex);
        }
    }

    /// <summary>
    /// Called through OnSetMode. The reboot menu gets an 11-unit right margin only when RebootList
    /// has entries.
    /// </summary>
    private void SetMode(GearSettingsViewModel.PageLayout layout)
    {
        if (_DataContext.RebootList.Count > 0)
        {
            MenuReboot.Margin = new Thickness(0, 0, 11, 0);
        }
        else
        {
            MenuReboot.Margin = new Thickness(0, 0, 0, 0);
        }

        // Rds locks the computer-info tab and opens connection options. Any other value turns on
        // both tabs, opens computer info and is stored as Default.
        if (layout == GearSettingsViewModel.PageLayout.Rds)
        {
            // 開啟遠端桌面時，電腦資訊頁面應該要鎖定不能開啟
            EnablePage(0, false);
            EnablePage(1, true);
            SwitchPage(1);
        }
        else
        {
            EnablePage(0, true);
            EnablePage(1, true);
            SwitchPage(0);
            layout = GearSettingsViewModel.PageLayout.Default;
        }

        if (_DataContext is not null) _DataContext.Layout = layout;
    }

    /// <summary>
    /// Showing starts the spinner and hides both the status icon and the upgrade button. Hiding
    /// stops the spinner and shows the button again. The status icon appears only when an upgrade
    /// request time exists: orange while polling, gray otherwise.
    /// </summary>
    public void ShowUpgradeLoading(bool show)
    {
        if (show)
        {
            LoadingControlUpgrade.Visibility = Visibility.Visible;
            LoadingControlUpgrade.Start();
            ImageUpgradeStatus.Visibility = Visibility.Hidden;

            if (_DataContext is not null)
            {
                _DataContext.ShowUpgradeButton = false;
            }
        }
        else
        {
            LoadingControlUpgrade.Visibility = Visibility.Hidden;
            LoadingControlUpgrade.Stop();

            if (_DataContext is not null)
            {
                if (_DataContext.UpgradeRequestedTime.HasValue)
                {
                    if (_DataContext.IsSrsUpgradePolling)
                    {
                        // SetResourceReference ties the image to the resource key, so the icon
                        // follows later resource changes such as a theme switch.
                        ImageUpgradeStatus.SetResourceReference(Image.SourceProperty, "icon_gear_info_orange");
                    }
                    else
                    {
                        ImageUpgradeStatus.SetResourceReference(Image.SourceProperty, "icon_gear_info_gray");
                    }
                    ImageUpgradeStatus.Visibility = Visibility.Visible;
                }
                else
                {
                    ImageUpgradeStatus.Visibility = Visibility.Hidden;
                }

                _DataContext.ShowUpgradeButton = true;
            }
        }
    }
}
