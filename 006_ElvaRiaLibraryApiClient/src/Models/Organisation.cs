/*
 * Concrete organisation type; adds nothing to BaseOrganisation.
 */
namespace ElvaRia.Library.Api.Client.Models
{
    public class Organisation : BaseOrganisation {
     #region Properties
        #endregion Properties

    }
}
