using System.Threading.Tasks;
using EvvaVio.Model.Communicate;

namespace EvvaVio.Utils
{
    public delegate Task<ResponseBase> HandleMessage(ResponseBase message);
}
