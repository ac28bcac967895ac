using System.Windows;

namespace solmetix
{
    public partial class App : Application
    {
        /// <summary>
        /// The V3 client runs in the background, so log lines go out as relayed JSON requests.
        /// </summary>
        public bool IsV3InBackgroundMode { get; set; }
    }
}
