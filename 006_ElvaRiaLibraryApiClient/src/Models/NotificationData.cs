using System.Collections.Generic;

namespace ElvaRia.Library.Api.Client.Models
{
    /// <summary>
    /// Body of POST v2/notifications/notify.
    /// </summary>
    public class NotificationData
    {
        public List<string> Ids { get; set; }

        public int Status { get; set; }

        public bool SendEmail { get; set; }
    }
}
