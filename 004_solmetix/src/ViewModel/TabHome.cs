using System;
using solmetix.Cloud.APIs;

namespace solmetix.ViewModel
{
    /// <summary>
    /// View model of the V4 home page. It takes the team list the home process fetches for it.
    /// </summary>
    public class TabHome : TabBase
    {
        public Action<ApiResultTeamList> OnTeamList { get; set; }
        public override string ModuleName { get => "TabHome"; }
    }
}
