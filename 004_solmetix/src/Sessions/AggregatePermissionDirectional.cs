using System;
using System.Linq;

namespace solmetix.Sessions
{
    /// <summary>
    /// Only bits 0 and 1 are in use; Unsupport is the empty set, so a HasFlag check against it is
    /// always true.
    /// </summary>
    [Flags]
    public enum AggregatePermissionDirectional
    {
        /// <summary>
        /// CAP
        /// Client PC doesn't support the feature. Show the unsupported info to the user
        /// </summary>
        Unsupport = 0,

        /// <summary>
        /// CAP
        /// Client PC is allowed to send session aggregation permission info to the session PC.
        /// </summary>
        Upstream = 1 << 0,

        /// <summary>
        /// CAP
        /// Client computer can receive the session aggregation permission info from the remote PC and 
        /// show the information to the user
        /// </summary>
        Downstream = 1 << 1,

        /// <summary>
        /// CAP
        /// Client computer can receive the session aggregation permission info from the remote PC and 
        /// show the information to the user. Also it can send its session aggregation permission info to 
        /// the remote PC
        /// </summary>
        Both = Upstream | Downstream,
    }
}
