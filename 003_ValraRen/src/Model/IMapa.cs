/*
 * Disposable contract whose only member is one asynchronous, Task-returning map update.
 */
using System.Threading.Tasks;

namespace ValraRen.Model;

public interface IMapa : IDisposable
{
    Task AtualizaMapaAsync();
}
