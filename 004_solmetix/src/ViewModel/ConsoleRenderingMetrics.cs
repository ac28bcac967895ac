using System;
using solmetix.Sessions;

namespace solmetix.ViewModel
{
    /// <summary>
    /// Declare the definition of delegate to get Console Display Height
    /// </summary>
    /// <returns>Console Display Height</returns>
    public delegate Int16 ConsoleRenderGetDisplayHeightDelegate();
}
