/*
 * Names a subject by an unsigned numeric id and text.
 */
namespace ElvaRia.Library.Api.Client
{
    public class PushToMetadata
    {
        #region Public Properties

        public ulong SubjectId { get; set; }

        public string Subject { get; set; }

        #endregion Public Properties
    }
}
