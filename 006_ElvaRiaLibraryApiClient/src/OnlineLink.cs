/*
 * A stored play link tied to a library id, with a module, a title and a creation time.
 */
using System;

namespace ElvaRia.Library.Api.Client
{
    public class OnlineLink
    {
        #region Public Properties

        public Guid Id { get; set; }
        public Guid LibraryId { get; set; }

        public string Module { get; set; }

        public string PlayLink { get; set; }

        public string Title { get; set; }

        public DateTime DateCreated { get; set; }
        #endregion Public Properties
    }
}
