/*
 * Dispatches an action with untyped arguments; the caller picks the result type.
 */
using System.Threading.Tasks;

namespace EvvaVio.Mediators
{
    public interface IMediator<in TAction>
    {
        Task<T> Execute<T>(TAction action, params object[] objs);
    }
}
