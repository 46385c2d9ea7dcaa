/*
 * Account credentials; the registry reader fills in only UserName and Password.
 */
namespace ElvaRia.Exchange.Components.Models
{
    public class ExchangeAccount
    {
        public int Id { get; set; }

        public string UserName { get; set; }

        public string Password { get; set; }

        public bool Enabled { get; set; }
    }
}
