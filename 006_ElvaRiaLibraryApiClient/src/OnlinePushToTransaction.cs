/*
 * Extends the common transaction with an IsMaster flag, a region code and subject metadata.
 */
namespace ElvaRia.Library.Api.Client
{
    public class OnlinePushToTransaction : OnlineCommonTransaction
    {
        #region Public Properties

        public bool IsMaster { get; set; }

        public string RegionCode { get; set; }

        public PushToMetadata Metadata { get; set; }

        #endregion Public Properties
    }
}
