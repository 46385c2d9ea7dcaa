/*
 * A media channel with its own Name override, a short channel number and a description.
 */
namespace ElvaRia.Library.Api.Client.Models
{
    public class MediaChannel : BaseMediaObject {
        #region Properties

        public override string Name { get; set; }

        public short Number { get; set; }

        public string Description { get; set; }

        #endregion Properties

    }
}
