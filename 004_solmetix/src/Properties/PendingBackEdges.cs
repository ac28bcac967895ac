// Temporary faces of types that files in the build use and whose folders are not in the build yet
// (see solmetix.csproj and README). Each carries only the members those files use. Delete a class
// here when its own file comes into the build.
using System.Collections.ObjectModel;

// Namespaces that files in the build name in using lines, declared by folders not yet in the build.
namespace solmetix.Flows { }
namespace solmetix.PageControls { }

namespace solmetix.ViewModel
{
    // Until ViewModel/ToolbarCtrl.cs joins the build (batch 5).
    public class ToolMenuItem
    {
        public virtual string IconUri { get; set; }
        public string IconBackColor { get; set; }
        public ObservableCollection<ToolMenuItem> Children { get; } = new ObservableCollection<ToolMenuItem>();
    }

    public class IconMenuItem : ToolMenuItem
    {
    }

    public class TextBetweenTwoIconsMenuItem : ToolMenuItem
    {
        public string ContentIconUri { get; set; }
        public string ContentIconUri2 { get; set; }
    }
}
