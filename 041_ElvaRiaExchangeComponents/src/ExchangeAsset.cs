/*
 * Data for one asset record in the local XML cache, including its import entries.
 */
using System;
using System.Collections.Generic;

namespace ElvaRia.Exchange.Components
{
    public class ExchangeAsset
    {
        public ulong Id { get; set; }

        public string Title { get; set; }

        public DateTime BroadcastTime { get; set; }

        public string Description { get; set; }

        public string ChannelName { get; set; }

        public string CategoryName { get; set; }

        public string RegionName { get; set; }

        public List<ExchangeInstalledAsset> InstalledAssets { get; set; }

        /// <summary>
        /// Left null by the constructor; records read through XElementExtension get "1.0" when
        /// there is no version attribute.
        /// </summary>
        public string Version { get; set; }


        public ExchangeAsset()
        {
            this.InstalledAssets = new List<ExchangeInstalledAsset>();
        }
    }
}
