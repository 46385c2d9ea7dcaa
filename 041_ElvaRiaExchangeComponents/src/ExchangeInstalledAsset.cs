/*
 * Data for one import of an asset: its id, time and owning asset.
 */
using System;

namespace ElvaRia.Exchange.Components
{
    public class ExchangeInstalledAsset
    {
        public int Id { get; set; }

        public DateTime CreationTime { get; set; }

        public ExchangeAsset Asset { get; set; }
    }
}
