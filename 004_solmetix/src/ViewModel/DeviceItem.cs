using System;
using System.Windows;
using System.Windows.Media;

namespace solmetix.ViewModel
{
    /// <summary>
    /// Bindable row for one local USB device that can be redirected. Only the properties that use
    /// SetProperty raise change notifications. The auto-properties and the Index field are not
    /// observed by the UI after binding, so set them before the item is shown.
    /// </summary>
    public class DeviceItem : TabBase
    {

        #region ===binding item==========================================
        /// <summary>
        /// String fields default to empty rather than null, so bindings and comparisons can read
        /// them without a null check.
        /// </summary>
        public string HardwareId { get; set; } = string.Empty;
        public string Name { get; set; } = string.Empty;
        public string Vendor { get; set; } = string.Empty;
        public string SrsName { get; set; } = string.Empty;

        /// <summary>
        /// Public field, not a property, so WPF bindings cannot reach it and changes are never
        /// announced.
        /// </summary>
        public int Index;

        private bool _isSelected;
        public override bool IsSelected
        {
            get => _isSelected;
            set => SetProperty(ref _isSelected, value);
        }

        private bool _isAttach;
        public bool IsAttach
        {
            get => _isAttach;
            set => SetProperty(ref _isAttach, value);
        }

        private bool _isAutoRedirect;
        public bool IsAutoRedirect
        {
            get => _isAutoRedirect;
            set => SetProperty(ref _isAutoRedirect, value);
        }

        /// <summary>
        /// Starts true, so a new device can be interacted with until it is explicitly disabled.
        /// </summary>
        private bool _isEnabled = true;
        public bool IsEnabled
        {
            get => _isEnabled;
            set => SetProperty(ref _isEnabled, value);
        }

        /// <summary>
        /// Plain auto-property with no notification, so changing it after binding does not update
        /// the view. Hidden keeps its layout space, unlike Collapsed.
        /// </summary>
        public Visibility ShowRedirect { get; set; } = Visibility.Hidden;

        private DrawingImage _DeviceIcon;
        public DrawingImage DeviceIcon
        {
            get => _DeviceIcon;
            set => SetProperty(ref _DeviceIcon, value);
        }
        #endregion

        private bool _isSelfAttach;
        public bool IsSelfAttach
        {
            get => _isSelfAttach;
            set => SetProperty(ref _isSelfAttach, value);
        }

        #region "usb driver fields"
        /// <summary>
        /// This field didn't get set when the device was attached.
        /// </summary>
        public int Class { get; set; }
        /// <summary>
        /// This field didn't get set when the device was attached.
        /// </summary>
        public int SubClass { get; set; }
        /// <summary>
        /// This field didn't get set when the device was attached.
        /// </summary>
        public int Version { get; set; }
        /// <summary>
        /// This field didn't get set when the device was attached.
        /// </summary>
        public int NumberOfConfiguration { get; set; }
        /// <summary>
        /// This field didn't get set when the device was attached.
        /// </summary>
        public int NumberOfInterface { get; set; }
        /// <summary>
        /// ProductId and VendorId carry no note saying they are missing on attach, unlike the other
        /// driver fields around them.
        /// </summary>
        public int ProductId { get; set; }
        /// <summary>
        /// This field didn't get set when the device was attached.
        /// </summary>
        public int Protocol { get; set; }
        /// <summary>
        /// This field didn't get set when the device was attached.
        /// </summary>
        public int UsbVersion { get; set; }
        public int VendorId { get; set; }
        /// <summary>
        /// Not available in ATTACH notification but available in QUERY.
        /// </summary>
        public int LastError { get; set; }
        #endregion
    }
}
