/*
 * View-model types for toolbar and menu entries. ToolMenuItem is a tree node: it owns an
 * observable list of child items, and each subclass fixes a Type string in its constructor that
 * says which kind of entry it is. Hover, enabled and opened changes update the IconStatus string
 * and then raise a change for IconUri. Dotted property paths are passed down to the child whose
 * ModelName matches. MoreMenuLinker keeps a single top item and shows only a percentage of its
 * children. Each linked control gets the opposite visibility of the child it is paired with.
 */
using CommunityToolkit.Mvvm.Messaging;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Reflection;
using System.Windows;
using System.Windows.Media;
using solmetix.Controls;
using solmetix.Utilities;
namespace solmetix.ViewModel
{
    public class ToolMenuItem : TabBase
    {
        /// <summary>
        /// These four values are what IconStatus holds. Every place in this file that changes
        /// IconStatus then raises a change for IconUri, so a binding on IconUri is read again.
        /// </summary>
        public const string IconStatusNormal = "default";
        public const string IconStatusHover = "hover";
        public const string IconStatusActive = "active";
        public const string IconStatusDisable = "disabled";
        /// <summary>
        /// Prefix for SetPropAndNotify, which writes the parent's property named Key followed by
        /// the given name. While Key is empty, that method does nothing.
        /// </summary>
        public string Key = string.Empty;
        public int Id = -1;
        public string IconStatus = IconStatusNormal;
        private string _type = "Text";
        protected string _iconUri = string.Empty;
        private bool _isSvg = true;
        private bool _isTrial = false;
        private ImageSource _icon = null;
        private string _title = string.Empty;
        private string _action = string.Empty;
        private string _radioGroup = string.Empty;
        protected bool _isCheckable = false;
        protected bool _isChecked = false;
        private bool _isEnabled = true;
        private string _shortcut = string.Empty;
        private Visibility _isVisible = Visibility.Visible;
        private bool _forceHiding = false;
        private bool _isOpened = false;
        private bool stayOpenOnClick = false;
        private bool _showTooltipOnDisable = false;
        /// <summary>
        /// Read from the application resources when the item is constructed, so Application.Current
        /// must already exist. The value is null if the resource is missing or is not a string.
        /// </summary>
        public string IconBackColor { get; set; } = Application.Current.Resources["String.Toolbar.Button.BackColor"] as string;
        public IconItem IconCtrl { get; set; } = null;
        public bool IsToolTipEnabled { get; set; } = true;
        private ObservableCollection<ToolMenuItem> _children;
        private string _tooltip = string.Empty;
        /// <summary>
        /// A 64-bit flag set. The constructor then loads its contents from a hex string.
        /// </summary>
        private BitFlags _flags = new BitFlags(64);
        public ToolMenuItem()
        {
            _children = new ObservableCollection<ToolMenuItem>();
            _flags.FromHexString("ffffff");
        }

        public override bool SetPropValue(string name, object value)
        {
            /*
             * Split complex name into submenu's name and submenu's inner name
             */
            bool ret = false;
            // Only the first dot splits the name, so the rest may hold more dots and is handled by
            // the child's own call. For example, "File.Export.Enabled" goes to the child "File"
            // with "Export.Enabled".
            int pos = name.IndexOf('.');
            if (pos == -1)
            {
                ret = base.SetPropValue(name, value);
            }
            else
            {
                var subName = name.Substring(0, pos);
                var subPartName = name.Substring(pos + 1);

                // The first child whose ModelName matches gets the value. If no child matches, the
                // method returns false and nothing is set.
                foreach (ToolMenuItem subItem in Children)
                {
                    if (subItem.ModelName == subName)
                    {
                        ret = subItem.SetPropValue(subPartName, value);
                        break;
                    }
                }
            }
            return ret;
        }

        /*
         * If the name contains . symbol, find it's sub-menu item and set value
         */
        public override bool SetPropValue(string name, string value)
        {
            /*
             * Split complex name into submenu's name and submenu's inner name
             */
            bool ret = false;
            int pos = name.IndexOf('.');
            if (pos == -1)
            {
                ret = base.SetPropValue(name, value);
            }
            else
            {
                var subName = name.Substring(0, pos);
                var subPartName = name.Substring(pos + 1);

                // Same routing as the object overload, but the value stays a string so the string
                // overload is called at every level, down to the base setter.
                foreach (ToolMenuItem subItem in Children)
                {
                    if (subItem.ModelName == subName)
                    {
                        ret = subItem.SetPropValue(subPartName, value);
                        break;
                    }
                }
            }
            return ret;
        }

        /// <summary>
        /// The kind of entry, set by each subclass constructor. IsEnabled and PreUICommandHandle
        /// compare it with "Icon" and "DrawIconAndText" to decide whether IconStatus changes.
        /// </summary>
        public string Type
        {
            get => _type;
            set => SetProperty(ref _type, value);
        }

        /// <summary>
        /// The icon as set now (read back when the menu is rebuilt).
        /// </summary>
        public string GetIconUri() => IconUri;

        /// <summary>
        /// Virtual so that IconAndTextMenuItem can also resolve the icon resource whenever the URI
        /// changes.
        /// </summary>
        public virtual string IconUri
        {
            get => _iconUri;
            set
            {
                SetProperty(ref _iconUri, value);
            }
        }

        public bool IsSvg
        {
            get => _isSvg;
            set => SetProperty(ref _isSvg, value);
        }

        /// <summary>
        /// Writes the field directly, so no change is raised for IsTrial itself, only for Icon.
        /// Setting it to false clears Icon even if Icon was set some other way.
        /// </summary>
        public bool IsTrial
        {
            get => _isTrial;
            set
            {
                _isTrial = value;
                if (_isTrial)
                    Icon = Application.Current.FindResource("menu_upgrade") as DrawingImage;
                else
                    Icon = null;
            }
        }

        public ImageSource Icon
        {
            get => _icon;
            set => SetProperty(ref _icon, value);
        }

        public string Title
        {
            get => _title;
            set => SetProperty(ref _title, value);
        }

        public string Action
        {
            get => _action;
            set
            {
                // AutomationId falls back to Action when no explicit id is set, so it is raised as
                // well.
                SetProperty(ref _action, value);
                OnPropertyChanged("AutomationId");
            }
        }

        public string RadioGroup
        {
            get => _radioGroup;
            set => SetProperty(ref _radioGroup, value);
        }

        public virtual bool IsCheckable
        {
            get => _isCheckable;
            set => SetProperty(ref _isCheckable, value);
        }

        /// <summary>
        /// Checking an item unchecks every sibling under a ToolMenuItem parent that has the same
        /// RadioGroup and a different ModelName. Two items that both have an empty RadioGroup count
        /// as one group. Unchecking leaves the siblings alone. Because the call is virtual, a
        /// sibling's own override also runs.
        /// </summary>
        public virtual bool IsChecked
        {
            get => _isChecked;
            set
            {
                if (value && Parent != null && Parent is ToolMenuItem)
                {
                    foreach (ToolMenuItem item in (Parent as ToolMenuItem).Children)
                    {
                        if (item.RadioGroup == RadioGroup && item.ModelName != ModelName)
                        {
                            item.IsChecked = false;
                        }
                    }
                }
                SetProperty(ref _isChecked, value);
            }
        }

        public bool IsEnabled
        {
            get => _isEnabled;
            set
            {
                SetProperty(ref _isEnabled, value);
                // Only "Icon" and "DrawIconAndText" items switch between the normal and disabled
                // icon status. Other types, including "IconAndText", keep their current status.
                if (Type == "Icon" || Type == "DrawIconAndText")
                {
                    IconStatus = (value == true) ? IconStatusNormal : IconStatusDisable;
                    OnPropertyChanged("IconUri");
                }
            }
        }

        public string Shortcut
        {
            get => _shortcut;
            set => SetProperty(ref _shortcut, value);
        }

        public Visibility IsVisible
        {
            get => _isVisible;
            set => SetProperty(ref _isVisible, value);
        }

        public bool ForceHiding
        {
            get => _forceHiding;
            set => SetProperty(ref _forceHiding, value);
        }

        /// <summary>
        /// Opening works like the radio rule in IsChecked: same-group siblings with a different
        /// ModelName are closed first. Each of those siblings runs this setter with false, which
        /// also runs its own close handling.
        /// </summary>
        public bool IsOpened
        {
            get => _isOpened;
            set
            {
                if (value == true)
                {
                    if (Parent != null && Parent is ToolMenuItem)
                    {
                        foreach (ToolMenuItem item in (Parent as ToolMenuItem).Children)
                        {
                            if (item.RadioGroup == RadioGroup && item.ModelName != ModelName)
                            {
                                item.IsOpened = false;
                            }
                        }
                    }
                }
                else
                {
                    // Closing stores _isOpened as false before running the "IsMenuClosed" handler.
                    // That handler's Icon branch therefore sees IsOpened as false and resets the
                    // icon.
                    SetProperty(ref _isOpened, value);
                    PreUICommandHandle("IsMenuClosed");
                }
                // Runs on both paths. When closing, the value was already stored above, so this
                // second store keeps the same false value.
                SetProperty(ref _isOpened, value);
            }
        }

        public bool StayOpenOnClick
        {
            get => stayOpenOnClick;
            set => SetProperty(ref stayOpenOnClick, value);
        }

        public bool ShowTooltipOnDisable
        {
            get => _showTooltipOnDisable;
            set => SetProperty(ref _showTooltipOnDisable, value);
        }

        public string ToolTip
        {
            get => _tooltip;
            set => SetProperty(ref _tooltip, value);
        }

        public override string AutomationId
        {
            // An explicitly set id wins. Otherwise the Action string serves as the automation id.
            get => (!string.IsNullOrEmpty(_automationId)) ? _automationId : Action;
            set => SetProperty(ref _automationId, value);
        }

        /// <summary>
        /// Clears the checked state without the radio-group pass in IsChecked. It also skips any
        /// override, so DrawIconAndText does not get a CheckmarkVisibility change from this path.
        /// </summary>
        protected void CancelChecked()
        {
            _isChecked = false;
            OnPropertyChanged("IsChecked");
        }

        /// <summary>
        /// The parameter hides the Action property. Inside this method, Action means the command
        /// string.
        /// </summary>
        public override bool PreUICommandHandle(string Action)
        {
            // Runs for any command, not only "IsMenuClosed". For example, a closed "Icon" item
            // that gets any command is put back to the normal icon.
            if ((string)Type == "Icon" && !IsOpened)
            {
                IconStatus = IconStatusNormal;
                OnPropertyChanged("IconUri");
            }

            if (Action == "IsMenuClosed" && IconCtrl != null)
                IconCtrl.ResetBackground();

            return base.PreUICommandHandle(Action);
        }

        public void MouseLeave()
        {
            // While the menu is open, the current icon status is kept so the entry does not drop
            // its look on mouse leave.
            if (IsOpened)
            {
                return;
            }
            IconStatus = IconStatusNormal;
            OnPropertyChanged("IconUri");
        }

        public void MouseEnter()
        {
            // Sets hover in every case, with no check of IsEnabled or IsOpened.
            IconStatus = IconStatusHover;
            OnPropertyChanged("IconUri");
        }

        /// <summary>
        /// Writes a public property of the parent by reflection. With Key "Zoom" and name "Level",
        /// it sets the parent's property "ZoomLevel". It returns quietly when there is no parent,
        /// Key is empty, or the property is missing or read-only. A value of the wrong type makes
        /// SetValue throw.
        /// </summary>
        public void SetPropAndNotify(string name, object value)
        {
            if (Parent == null)
            {
                return;
            }
            if (Key == string.Empty)
            {
                return;
            }
            string propertyName = Key + name;
            PropertyInfo propInfo = Parent.GetType().GetProperty(propertyName);
            if (propInfo == null)
            {
                return;
            }
            if (!propInfo.CanWrite)
            {
                return;
            }
            propInfo.SetValue(Parent, value);
        }

        public ObservableCollection<ToolMenuItem> Children
        {
            get => _children;
            // Replacing the collection raises no change, so bindings to Children or HasSubmenu are
            // not told.
            set => _children = value;
        }

        public bool HasSubmenu => Children.Count > 0;

        public BitFlags Flags
        {
            get => _flags;
            set => SetProperty(ref _flags, value);
        }

        /// <summary>
        /// Depth-first search in pre-order. Each item is tested before its descendants, and the
        /// first match in list order is returned. It returns null when nothing matches.
        /// </summary>
        static public ToolMenuItem FindWithModelName(ObservableCollection<ToolMenuItem> menu, string modelName)
        {
            ToolMenuItem retItem = null;

            foreach (ToolMenuItem item in menu)
            {
                if (item.ModelName == modelName)
                {
                    retItem = item;
                    break;
                }

                if (item.Children.Count > 0)
                {
                    retItem = FindWithModelName(item.Children, modelName);
                    if (retItem != null)
                        break;
                }
            }
            return retItem;
        }

        /// <summary>
        /// Same depth-first, first-match search as FindWithModelName, but it compares Action.
        /// </summary>
        static public ToolMenuItem FindWithAction(ObservableCollection<ToolMenuItem> menu, string action)
        {
            ToolMenuItem retItem = null;

            foreach (ToolMenuItem item in menu)
            {
                if (item.Action == action)
                {
                    retItem = item;
                    break;
                }

                if (item.Children.Count > 0)
                {
                    retItem = FindWithAction(item.Children, action);
                    if (retItem != null)
                        break;
                }
            }
            return retItem;
        }

        /// <summary>
        /// Same depth-first, first-match search, compared on Title.
        /// </summary>
        static public ToolMenuItem FindWithTitle(ObservableCollection<ToolMenuItem> menu, string title)
        {
            ToolMenuItem retItem = null;

            foreach (ToolMenuItem item in menu)
            {
                if (item.Title == title)
                {
                    retItem = item;
                    break;
                }

                if (item.Children.Count > 0)
                {
                    retItem = FindWithTitle(item.Children, title);
                    if (retItem != null)
                        break;
                }
            }
            return retItem;
        }
    }

    // 1. 动态调整可显示在ToolBar上的column数目
    //    定义最小单位为Percentage
    public class MoreMenuLinker
    {
        /// <summary>
        /// Last value given to Percentage. It starts at 0, so a first assignment of 0 does not run
        /// SetVisualRange.
        /// </summary>
        private int _percentage;
        /// <summary>
        /// When true, the visible share is taken from the end of the child list instead of the
        /// start.
        /// </summary>
        public bool CollapseInReverseOrder { get; set; }
        public ObservableCollection<ToolMenuItem> MenuItems { get; set; } = new ObservableCollection<ToolMenuItem>();
        /// <summary>
        /// Maps a child's GetHashCode to the controls whose visibility is kept opposite to that
        /// child.
        /// </summary>
        private Dictionary<int, object[]> _linkingUserControls { get; set; } = new Dictionary<int, object[]>();

        public MoreMenuLinker()
        {

        }

        public int Percentage
        {
            get => _percentage;
            set
            {
                // Recomputes only when the value actually changes. Adding children later does not
                // refresh them until a different percentage is set.
                if (_percentage != value)
                {
                    _percentage = value;
                    SetVisualRange(value);
                }
            }
        }

        /// <summary>
        /// Works only on MenuItems[0] and its children. It returns early when there is no top item
        /// or it has no children. The percentage is clamped to the range 0..100.
        /// </summary>
        private void SetVisualRange(int percentage)
        {
            if (MenuItems.Count <= 0)
            {
                return;
            }
            if (MenuItems[0].Children.Count <= 0)
            {
                return;
            }
            if (percentage < 0)
            {
                percentage = 0;
            }
            if (percentage > 100)
            {
                percentage = 100;
            }

            ToolMenuItem moreItem = MenuItems[0];

            // Integer division rounds down. For example, 5 children at 50% gives num = 2.
            int num = (MenuItems[0].Children.Count * percentage / 100);
            bool visible = true;
            if (CollapseInReverseOrder == true)
            {
                // In reverse mode the leading entries start hidden. With 5 children at 50%, num
                // becomes 3, so children 0–2 are collapsed and 3–4 are visible.
                num = (MenuItems[0].Children.Count - num);
                visible = false;
            }

            int count = 0;
            for (int i = 0; i < MenuItems[0].Children.Count; i++)
            {
                // The test uses num before it is decremented. With num = 2, children 0 and 1 keep
                // the starting visibility and child 2 onward flips. Once flipped, the value never
                // flips back.
                if (num-- <= 0)
                {
                    visible = (CollapseInReverseOrder == true) ? true : false;
                }
                moreItem.Children[i].IsVisible = visible ? Visibility.Visible : Visibility.Collapsed;
                if (visible == true)
                {
                    count++;
                }

                /*
                 * If the divider exist, changet to reverse visibility of the divider.
                 */
                object[] hideControls;
                // When a child is shown in this menu, its linked toolbar controls are hidden, and
                // when it is hidden they are shown.
                if (_linkingUserControls.TryGetValue(moreItem.Children[i].GetHashCode(), out hideControls))
                {
                    foreach (object hideControl in hideControls)
                    {
                        ToolMenuItem toolMenuItem = hideControl as ToolMenuItem;
                        if (toolMenuItem != null)
                        {
                            toolMenuItem.IsVisible = visible ? Visibility.Collapsed : Visibility.Visible;
                        }
                        else
                        {
                            UIElement uIElement = hideControl as UIElement;
                            if (uIElement != null)
                            {
                                uIElement.Visibility = visible ? Visibility.Collapsed : Visibility.Visible;
                            }
                            else
                            {
                                // Thrown partway through the loop. Children and controls already
                                // visited keep their new visibility.
                                throw new ArgumentException("[MoreMenuLinker] Linking control is neither menu nor UIElement");

                            }
                        }
                    }
                }
            }
            // The top item is collapsed when none of its children ended up visible.
            moreItem.IsVisible = (count > 0) ? Visibility.Visible : Visibility.Collapsed;
        }

        /// <summary>
        /// Keeps exactly one top item by clearing any earlier one. The linked-control map is not
        /// cleared.
        /// </summary>
        public void AddTopMenuItem(ToolMenuItem item)
        {
            if (MenuItems.Count > 0)
            {
                MenuItems.Clear();
            }
            MenuItems.Add(item);
        }

        /// <summary>
        /// A top item must have been added first, or nothing happens. ret is never set to true, so
        /// both paths return false.
        /// </summary>
        public bool AddComponentPair(ToolMenuItem item, params object[] userControl)
        {
            bool ret = false;
            if (MenuItems.Count <= 0)
            {
                return ret;
            }
            MenuItems[0].Children.Add(item);
            // Because of params, a call with no controls passes an empty array, which is still
            // stored. Adding the same item twice makes Dictionary.Add throw after the child has
            // already been appended.
            if (userControl != null)
            {
                _linkingUserControls.Add(item.GetHashCode(), userControl);
            }
            return ret;
        }
    }

    public class TextMenuItem : ToolMenuItem
    {
        public TextMenuItem(string title, bool isRoot = false)
        {
            Title = title;
            // A root text entry is marked "TopText" and any other text entry "Text".
            Type = isRoot ? "TopText" : "Text";
        }
    }

    public class IconMenuItem : ToolMenuItem
    {
        private double _width = 32;
        private double _height = 32;
        private string _functionDescription = string.Empty;
        private Thickness _imageMargin = new Thickness(1, 1, 1, 1);

        /// <summary>
        /// The icon defaults to 32×32 with a 1-pixel image margin.
        /// </summary>
        public IconMenuItem(string title, string icon)
        {
            Type = "Icon";
            IconUri = icon;
            Title = title;
        }
        public double Width
        {
            get => _width;
            set => SetProperty(ref _width, value);
        }

        public double Height
        {
            get => _height;
            set => SetProperty(ref _height, value);
        }

        public string FunctionDescription
        {
            get => _functionDescription;
            set => SetProperty(ref _functionDescription, value);
        }

        public Thickness ImageMargin
        {
            get => _imageMargin;
            set => SetProperty(ref _imageMargin, value);
        }
    }

    public class IconAndTextMenuItem : IconMenuItem
    {
        /// <summary>
        /// The base constructor already calls the overridden IconUri setter, so the resource lookup
        /// runs twice and Type goes from "Icon" to "IconAndText". Because of the final Type,
        /// IsEnabled and PreUICommandHandle do not change its IconStatus.
        /// </summary>
        public IconAndTextMenuItem(string title, string icon) : base(title, icon)
        {
            Type = "IconAndText";
            IconUri = icon;
            Title = title;
        }

        public override string IconUri
        {
            get => _iconUri;
            set
            {
                SetProperty(ref _iconUri, value);
                // WPF's FindResource throws if the key is missing. If the resource is not a
                // DrawingImage, the earlier Icon is kept.
                DrawingImage icon = Application.Current.FindResource(_iconUri) as DrawingImage;
                if (icon != null)
                {
                    Icon = icon;
                }
            }
        }
    }

    public class TextBetweenTwoIconsMenuItem : ToolMenuItem
    {
        private ImageSource _contentIcon;
        private ImageSource _contentIcon2;
        private double _height = 32;
        private string _contentIconUri = string.Empty;
        private Thickness _imageMargin = new Thickness(1, 1, 1, 1);
        private int _imageWidth = 24;
        private int _imageHeight = 24;
        private string _contentIconUri2 = string.Empty;
        private int _imageWidth2 = 16;
        private int _imageHeight2 = 16;
        private Thickness _imageMargin2 = new Thickness(1, 1, 1, 1);

        public TextBetweenTwoIconsMenuItem(string title, string icon, string icon2)
        {
            // The title also becomes the tooltip. The leading icon defaults to 24×24 and the
            // trailing one to 16×16.
            Type = "TextBetweenTwoIcons";
            ContentIconUri = icon;
            ContentIconUri2 = icon2;
            Title = title;
            ToolTip = title;
        }

        public double Height
        {
            get => _height;
            set => SetProperty(ref _height, value);
        }

        public string ContentIconUri
        {
            get => _contentIconUri;
            set
            {
                SetProperty(ref _contentIconUri, value);
                // Resolves the leading icon from application resources. If the resource is not a
                // DrawingImage, ContentIcon keeps its previous value.
                DrawingImage icon = Application.Current.FindResource(_contentIconUri) as DrawingImage;
                if (icon != null)
                {
                    ContentIcon = icon;
                }

            }
        }

        public ImageSource ContentIcon
        {
            get => _contentIcon;
            set => SetProperty(ref _contentIcon, value);
        }

        public Thickness ImageMargin
        {
            get => _imageMargin;
            set => SetProperty(ref _imageMargin, value);
        }

        public int ImageWidth
        {
            get => _imageWidth;
            set => SetProperty(ref _imageWidth, value);
        }

        public int ImageHeight
        {
            get => _imageHeight;
            set => SetProperty(ref _imageHeight, value);
        }

        public string ContentIconUri2
        {
            get => _contentIconUri2;
            set
            {
                SetProperty(ref _contentIconUri2, value);
                // Same lookup as ContentIconUri, but for the trailing icon.
                DrawingImage icon = Application.Current.FindResource(_contentIconUri2) as DrawingImage;
                if (icon != null)
                {
                    ContentIcon2 = icon;
                }
            }
        }

        public ImageSource ContentIcon2
        {
            get => _contentIcon2;
            set => SetProperty(ref _contentIcon2, value);
        }

        public int ImageWidth2
        {
            get => _imageWidth2;
            set => SetProperty(ref _imageWidth2, value);
        }

        public int ImageHeight2
        {
            get => _imageHeight2;
            set => SetProperty(ref _imageHeight2, value);
        }

        public Thickness ImageMargin2
        {
            get => _imageMargin2;
            set => SetProperty(ref _imageMargin2, value);
        }
    }

    public class CircularIconMenuItem : ToolMenuItem
    {
        private ImageSource _contentIcon;
        private bool _contentIconVisible;
        private double _width = 24;
        private double _height = 24;
        private int _diameter = 24;
        private string _abbreviation = string.Empty;
        private Color _textColor = Colors.White;
        private Color _circleBackground = Colors.Purple;
        private string _contentIconUri = string.Empty;
        private int _imageDiameter = 16;

        public CircularIconMenuItem(string title)
        {
            Type = "CircularIcon";
            Title = title;
        }

        public double Width
        {
            get => _width;
            set => SetProperty(ref _width, value);
        }

        public double Height
        {
            get => _height;
            set => SetProperty(ref _height, value);
        }

        public int Diameter
        {
            get => _diameter;
            set
            {
                SetProperty(ref _diameter, value);
                // FontSize is computed from Diameter, so it is raised here.
                OnPropertyChanged("FontSize");
            }
        }

        public string Abbreviation
        {
            get => _abbreviation;
            set => SetProperty(ref _abbreviation, value);
        }

        public Color TextColor
        {
            get => _textColor;
            set => SetProperty(ref _textColor, value);
        }

        public Color CircleBackground
        {
            get => _circleBackground;
            set => SetProperty(ref _circleBackground, value);
        }

        public string ContentIconUri
        {
            get => _contentIconUri;
            set
            {
                SetProperty(ref _contentIconUri, value);
                DrawingImage icon = Application.Current.FindResource(_contentIconUri) as DrawingImage;
                if (icon != null)
                {
                    ContentIcon = icon;
                }

            }
        }

        public ImageSource ContentIcon
        {
            get => _contentIcon;
            set => SetProperty(ref _contentIcon, value);
        }

        public bool ContentIconVisible
        {
            get => _contentIconVisible;
            set => SetProperty(ref _contentIconVisible, value);
        }

        public int ImageDiameter
        {
            get => _imageDiameter;
            set => SetProperty(ref _imageDiameter, value);
        }

        public int FontSize
        {
            // Integer arithmetic. The default diameter 24 gives 72 / 5 = 14.
            get => Diameter * 3 / 5;
        }
    }

    public class SplitMenuItem : ToolMenuItem
    {
        public SplitMenuItem()
        {
            Type = "Split";
        }
    }

    public class VerticalSplitMenuItem : ToolMenuItem
    {
        public VerticalSplitMenuItem()
        {
            Type = "VerticalSplit";
        }
    }
    public class SpaceMenuItem : ToolMenuItem
    {
        /// <summary>
        /// A plain auto-property, so changes raise no notification.
        /// </summary>
        public int SpaceWidth { get; set; } = 12;
        public SpaceMenuItem()
        {
            Type = "Space";
        }
    }

    public class DrawIconAndText : ToolMenuItem
    {
        /// <summary>
        /// The right margin is subtracted from Width for each reserved column in TextWidth.
        /// </summary>
        private Thickness _margin = new Thickness(0, 0, 4, 0);
        private double _width = 24;
        private double _height = 24;
        private string _functionDescription = string.Empty;
        private Thickness _imageMargin = new Thickness(1, 1, 1, 1);
        private bool _reserveSpace4NonCheckable = true;
        // Possibility values = collapsed / visible
        private Visibility _isIconVisible = Visibility.Collapsed;
        private Visibility _isTextVisible = Visibility.Collapsed;
        private Visibility _isShortCutVisible = Visibility.Collapsed;
        protected string _checkMarkUri = string.Empty;
        protected string _subItemUri = string.Empty;
        private double _TextWidth = 300;
        /// <summary>
        /// An empty icon string is stored as is. The checkmark and submenu arrow use fixed resource
        /// keys.
        /// </summary>
        public DrawIconAndText(string title, string icon = "")
        {
            Type = "DrawIconAndText";
            IconUri = icon;
            Title = title;
            CheckMarkUri = "icon_item_checkmark";
            SubItemArrowUri = "icon_arrow_right";
        }

        public Thickness Margin
        {
            get => _margin;
            set => SetProperty(ref _margin, value);
        }

        public double Width
        {
            get => _width;
            set => SetProperty(ref _width, value);
        }

        public double Height
        {
            get => _height;
            set => SetProperty(ref _height, value);
        }

        public string FunctionDescription
        {
            get => _functionDescription;
            set => SetProperty(ref _functionDescription, value);
        }

        public Thickness ImageMargin
        {
            get => _imageMargin;
            set => SetProperty(ref _imageMargin, value);
        }

        public bool ReserveSpace4NonCheckable
        {
            get => _reserveSpace4NonCheckable;
            set
            {
                // Both derived properties depend on this flag, so they are raised only on a real
                // change.
                if (_reserveSpace4NonCheckable != value)
                {
                    SetProperty(ref _reserveSpace4NonCheckable, value);
                    OnPropertyChanged("CheckmarkVisibility");
                    OnPropertyChanged("TextWidth");
                }
            }
        }

        /// <summary>
        /// A checkable item shows the mark only when checked. A non-checkable item keeps the column
        /// as Hidden when space is reserved, or drops it as Collapsed otherwise.
        /// </summary>
        public Visibility CheckmarkVisibility
        {
            get
            {
                if (IsCheckable)
                {
                    return IsChecked ? Visibility.Visible : Visibility.Hidden;
                }
                else if (ReserveSpace4NonCheckable)
                {
                    return Visibility.Hidden;
                }
                else
                {
                    return Visibility.Collapsed;
                }
            }
        }

        public override bool IsCheckable
        {
            get => _isCheckable;
            // Writes the field directly. Only CheckmarkVisibility is raised, not IsCheckable.
            set
            {
                _isCheckable = value;
                OnPropertyChanged("CheckmarkVisibility");
            }
        }

        public override bool IsChecked
        {
            get => _isChecked;
            set
            {
                // The base setter applies the radio-group rule before the checkmark visibility is
                // refreshed.
                base.IsChecked = value;
                OnPropertyChanged("CheckmarkVisibility");
            }
        }

        public Visibility IsDerivedIconVisible
        {
            get => _isIconVisible;
            set => SetProperty(ref _isIconVisible, value);
        }

        public Visibility IsTextVisible
        {
            get => _isTextVisible;
            set => SetProperty(ref _isTextVisible, value);
        }

        public Visibility IsShortCutVisible
        {
            // A non-empty Shortcut always shows the shortcut column. The stored value matters only
            // when there is no shortcut.
            get =>
                string.IsNullOrEmpty(Shortcut) == false ?
                                 Visibility.Visible : _isShortCutVisible;
            set => SetProperty(ref _isShortCutVisible, value);
        }

        public Visibility IsSubItemArrowVisible
        {
            // Computed from HasSubmenu. Nothing here raises a change when children are added.
            get => HasSubmenu == false ? Visibility.Collapsed : Visibility.Visible;
        }

        /// <summary>
        /// The setter stores the full width and the getter returns what is left after the reserved
        /// columns. Example: Width 24 and Margin.Right 4 take 20 per column, so with all three
        /// columns the result is 300 − 60 = 240. When the text is not Visible, the full stored
        /// width is returned.
        /// </summary>
        public double TextWidth
        {
            get
            {
                double w = _TextWidth;
                if (IsTextVisible == Visibility.Visible)
                {
                    // Checks only the reserve flag, not IsCheckable, so a checkable item without
                    // reserved space loses no width here.
                    if (ReserveSpace4NonCheckable == true)
                    {
                        w -= Width - Margin.Right;
                    }
                    if (IsDerivedIconVisible == Visibility.Visible)
                    {
                        w -= Width - Margin.Right;
                    }
                    if (IsSubItemArrowVisible == Visibility.Visible)
                    {
                        w -= Width - Margin.Right;
                    }
                }
                return w;
            }
            set => SetProperty(ref _TextWidth, value);
        }

        public virtual string CheckMarkUri
        {
            get => _checkMarkUri;
            set => SetProperty(ref _checkMarkUri, value);
        }

        public virtual string SubItemArrowUri
        {
            get => _subItemUri;
            set => SetProperty(ref _subItemUri, value);
        }
    }
}
