using System.Threading.Tasks;

namespace solmetix.Flows
{
    public partial class DashboardTask
    {
        /// <summary>
        /// The group a rename or delete dialog is about (HandleGroupOperation sets it).
        /// </summary>
        private string _groupOpOldName = string.Empty;

        /// <summary>
        /// "LaunchSession``uuid``type[``ext]" from the computer list, details and SOS pages.
        /// </summary>
        private async Task<int> HandleLaunchSession(string cmd)
        {
            return await ExecDashboardAppLaunch(cmd);
        }

        private void OnCallback_ModifyGroupName(object o)
        {
            LogRenameGroupRequest(o);
            RenameComputerGroup(_groupOpOldName, o);
        }

        private void OnCallback_DeleteGroupOp(object o)
        {
            LogDeleteGroupRequest(o);
            DeleteComputerGroup(_groupOpOldName, o);
        }

        private void OnCallback_CreateGroupOp(object o)
        {
            LogCreateGroupRequest(o);
            CreateComputerGroup(o);
        }

        private void OnCallback_GenerallyModalMessageCancel(object o)
        {
        }
    }
}
