/*
 * A record of one online transaction: ids, user email, product and display names, tracking code,
 * file size, a message and an integer Notified value.
 */
using System;

namespace ElvaRia.Library.Api.Client
{
    public class OnlineCommonTransaction
    {
        #region Public Properties

        public Guid Id { get; set; }

        public string UserEmail { get; set; }

        public Guid CustomerId { get; set; }

        public string ExternalId { get; set; }

        public string ProductName { get; set; }

        public string DisplayName { get; set; }
 
        /// <summary>
        /// Kept as a string; nothing here parses or checks its format.
        /// </summary>
        public string DateCreated { get; set; }

        public string TrackingCode { get; set; }

        public long FileSize { get; set; }

        public string Message { get; set; }

        public int Notified { get; set; }

        #endregion Public Properties
    }
}
