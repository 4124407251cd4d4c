using System.Threading.Tasks;

namespace EvvaVio.Observer.Interface
{
    public interface IObserver
    {
        Task Update(object data);
    }
}
