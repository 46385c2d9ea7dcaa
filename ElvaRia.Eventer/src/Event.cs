namespace ElvaRia.Eventer
{
    /// <summary>Base of the events raised on the event bus.</summary>
    public abstract class Event
    {
        protected Event(EventId eventId)
        {
            EventId = eventId;
        }

        public EventId EventId { get; private set; }
    }

    /// <summary>Identifies a kind of event by number.</summary>
    public class EventId
    {
        public EventId(int id)
        {
            Id = id;
        }

        public int Id { get; private set; }

        public override string ToString()
        {
            return Id.ToString(System.Globalization.CultureInfo.InvariantCulture);
        }
    }
}
