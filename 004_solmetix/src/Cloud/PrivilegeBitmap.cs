/*
 * Five privileges numbered consecutively, from GroupEdit 0 to GropuMove4GroupAdmin 4.
 */
namespace solmetix.Cloud
{
    public enum PrivilegeBitmap
    {
        GroupEdit = 0,
        GroupAssign,
        ServiceDeskTechnician,
        ChannelManagement,
        GropuMove4GroupAdmin,
    }
}
