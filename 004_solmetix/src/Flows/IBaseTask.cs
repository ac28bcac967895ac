/*
 * A contract for an async task that can be run and carries a settable unique id.
 */
using System.Threading.Tasks;

namespace solmetix.Flows
{
    public interface IBaseTask
    {
        Task Run();

        string UniqueId { get; set; }
    }
}
