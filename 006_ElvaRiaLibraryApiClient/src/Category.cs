/*
 * A category held as a plain pair of string id and name.
 */
namespace ElvaRia.Library.Api.Client
{
    public class Category
    {
        #region Public Properties

        public string Id { get; set; }

        public string Name { get; set; }

        #endregion Public Properties
    }
}
