/*
 * Plain data holder for an input message box, filled by its constructor. Its auto-properties raise
 * no change notifications when set later.
 */
using CommunityToolkit.Mvvm.ComponentModel;

namespace solmetix.ViewModel
{
    public class InputMessageBoxViewModel : ObservableObject
    {
        public string Title { get; set; }
        public string Description { get; set; }
        public string InputText { get; set; }

        public InputMessageBoxViewModel(string Title, string Description, string InputText)
        {
            this.Title = Title;
            this.Description = Description;
            this.InputText = InputText;
        }
    }
}
