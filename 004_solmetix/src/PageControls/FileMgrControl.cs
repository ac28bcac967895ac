/*
 * Fixed numbers for the file manager's local or remote pane and its navigation buttons.
 */
namespace solmetix.PageControls
{
     public enum FMViewType
     {
        Local = 0,
        Remote = 1,
     }
     public enum FMBtnType
     {
        Home = 0,
        Previous = 1,
        Next = 2,
        ParentFolder = 3,
        NewFolder = 4,
     }
     
}
