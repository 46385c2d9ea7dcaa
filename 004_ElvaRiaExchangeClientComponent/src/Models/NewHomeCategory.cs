/*
 * Plain data holder pairing a numeric Id with a display Name.
 */
namespace ElvaRia.Exchange.Client.Component.Models
{
    public class NewHomeCategory
    {
        public ulong Id { get; set; }

        public string Name { get; set; }
    }
}
