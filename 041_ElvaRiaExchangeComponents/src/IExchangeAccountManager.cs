/*
 * Contract for fetching the stored account, which is null when none exists.
 */
namespace ElvaRia.Exchange.Components
{
    using ElvaRia.Exchange.Components.Models;

    public interface IExchangeAccountManager
    {
        ExchangeAccount GetAccountInfo();
    }
}
