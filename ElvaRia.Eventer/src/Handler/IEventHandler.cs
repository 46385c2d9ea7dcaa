using System.Threading.Tasks;

namespace ElvaRia.Eventer.Handler
{
    /// <summary>Handles the events of one type (and of the types derived from it).</summary>
    public interface IEventHandler<TEvent> where TEvent : Event
    {
        Task HandleEventAsync(TEvent evt);
    }
}
