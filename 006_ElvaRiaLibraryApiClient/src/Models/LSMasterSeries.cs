/*
 * A series reduced to name and description, with no id or dates.
 */
namespace ElvaRia.Library.Api.Client.Models
{
    public class LSMasterSeries
    {
        #region Constructors

        #endregion Constructors

        #region Properties
        public string Description { get; set; }
        public string Name { get; set; }
        #endregion Properties

    }
}
