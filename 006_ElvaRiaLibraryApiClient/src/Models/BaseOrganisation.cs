/*
 * Adds organisation status and type to media objects.
 */
namespace ElvaRia.Library.Api.Client.Models
{
    public abstract class BaseOrganisation : BaseMediaObject
    {
        #region Properties

        public OrganisationStatus OrgStatus { get; set; }
        public OrganisationType OrgType { get; set; }
        /// <summary>
        /// Hides the inherited byte Status; code typed as BaseGraphObject still reads the byte.
        /// </summary>
        public ObjectStatus Status { get; set; }

        #endregion Properties
    }
}
