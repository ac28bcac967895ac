using System.Windows.Controls;

namespace solmetix.Controls
{
    /// <summary>
    /// Interaction logic for SosInviteDialog.xaml
    /// The SOS invitation dialog (SosInviteViewModel): pick, edit and save a template, send it by e-mail.
    /// </summary>
    public partial class SosInviteDialog : UserControl
    {
        public SosInviteDialog()
        {
            InitializeComponent();
        }
    }
}
