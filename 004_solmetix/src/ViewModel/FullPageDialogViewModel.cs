/*
 * Holds the layout settings for a full-page dialog layer and routes key presses to named actions.
 * AddKeyTrigger fills a key-to-action map. GetKeyEventHandler returns one cached handler whose
 * key-down callback calls HandleKey, which runs CommandAction.Execute with the mapped string.
 * ApplySettingTo copies the margin, corner radius and alignments onto a Border.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace solmetix.ViewModel
{
    /// <summary>
    /// A full page dialog will cover and hide all contents behind it on a floating window.<br />
    /// Caller need to provide a UserControl to show, and the view model's parameters should be changed before showing it.
    /// </summary>
    public class FullPageDialogViewModel : InnerPopupViewModel, IFloatingLayerViewModel
    {

        public string LayerName { get; set; } = "FullPageDialog";
        private Thickness _margin = new Thickness(0, 0, 0, 0);
        private CornerRadius _cornerRadius = new CornerRadius(4, 4, 4, 4);
        private KeyEventHandler _keyEventHandler;

        /// <summary>
        /// Holds at most one action per key. It is protected, so a subclass that overrides
        /// HandleKey can read or fill it directly.
        /// </summary>
        protected Dictionary<Key, string> _keyAction = new Dictionary<Key, string>();

        #region binding properties
        public System.Windows.HorizontalAlignment LayerHorizontalAlignment { get; set; } = HorizontalAlignment.Stretch;
        public System.Windows.VerticalAlignment LayerVerticalAlignment { get; set; } = VerticalAlignment.Stretch;

        #endregion

        public FullPageDialogViewModel()
        {
        }

        public void AddKeyTrigger(Key key, String action)
        {
            // Removing first avoids the ArgumentException that Dictionary.Add throws on a
            // duplicate key, so the last action registered for a key replaces the earlier one.
            if (_keyAction.ContainsKey(key))
                _keyAction.Remove(key);
            _keyAction.Add(key, action);
        }

        public KeyEventHandler GetKeyEventHandler()
        {
            // The delegate is created on the first call and reused, so every caller receives the
            // same instance.
            if (_keyEventHandler == null)
                _keyEventHandler = new KeyEventHandler(OnKeyDownHandler);
            return _keyEventHandler;
        }

        private void OnKeyDownHandler(object sender, KeyEventArgs e)
        {
            // Handled is true only when the key has a mapping, so unmapped keys continue through
            // normal WPF event routing.
            e.Handled = HandleKey(e.Key);
        }

        public virtual bool HandleKey(Key key)
        {
            if (_keyAction.ContainsKey(key))
            {
                // The stored string is passed unchanged, and true is returned whatever the action
                // does.
                CommandAction.Execute(_keyAction[key]);
                return true;
            }
            return false;
        }

        public bool ReuseExistingLayer { get; set; } = false;
        public TaskCompletionSource<String> ShowingTaskCompletionSource { get; set; }
        public int DisplayDuration { get; set; } = 0;

        public Thickness ContentMargin
        {
            get => _margin;
            set
            {
                SetProperty(ref _margin, value);
            }
        }

        public CornerRadius CornerRadiusSetting
        {
            get => _cornerRadius;
            set
            {
                SetProperty(ref _cornerRadius, value);
            }
        }

        /// <summary>
        /// Values are copied once at call time, so later changes to these properties do not reach
        /// the Border unless this is called again.
        /// </summary>
        public void ApplySettingTo(Border border)
        {
            border.CornerRadius = CornerRadiusSetting;
            border.Margin = ContentMargin;
            border.HorizontalAlignment = LayerHorizontalAlignment;
            border.VerticalAlignment = LayerVerticalAlignment;
        }
    }
}
