/*
 * Configures a small floating bubble popup, by default 200 by 150 with 4-pixel rounded corners. It
 * carries the layer name, alignment and reuse settings that a floating-layer host reads.
 * ApplySettingTo copies the corner radius, size, margin and alignment onto a WPF Border.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Threading.Tasks;
using System.Windows.Threading;
using solmetix.Log;

namespace solmetix.ViewModel
{
    public class BubbleDialogViewModel : InnerPopupViewModel, IFloatingLayerViewModel
    {
        private Thickness _margin = new Thickness(0, 0, 0, 0);
        private CornerRadius _cornerRadius = new CornerRadius(4, 4, 4 ,4);

        public string LayerName { get; set; } = @"BubbleDialog";

        public HorizontalAlignment LayerHorizontalAlignment { get; set; } = HorizontalAlignment.Stretch;

        public VerticalAlignment LayerVerticalAlignment { get; set; } = VerticalAlignment.Stretch;

        public BubbleDialogViewModel()
        {
            PopupWidth = 200;
            PopupHeight = 150;
        }
        
        public bool ReuseExistingLayer { get; set; }

        public TaskCompletionSource<string> ShowingTaskCompletionSource { get; set; }

        public int DisplayDuration { get; set; }

        #region Display Settings

        public Thickness ContentMargin
        {
            get => _margin;
            set => SetProperty(ref _margin, value);
        }

        public CornerRadius CornerRadiusSetting
        {
            get => _cornerRadius;
            set => SetProperty(ref _cornerRadius, value);
        }

        public virtual void ApplySettingTo(Border border)
        {
            border.CornerRadius = this.CornerRadiusSetting;
            // The border is 10 larger than the popup in each dimension, so the defaults give 210
            // by 160.
            border.Width = this.PopupWidth + 10;
            border.Height = this.PopupHeight + 10;
            border.Margin = this.ContentMargin;
            // With explicit Width and Height set above, Stretch cannot enlarge the border, and WPF
            // centres it in its slot.
            border.HorizontalAlignment = this.LayerHorizontalAlignment;
            border.VerticalAlignment = this.LayerVerticalAlignment;
        }
        #endregion
    }
}
