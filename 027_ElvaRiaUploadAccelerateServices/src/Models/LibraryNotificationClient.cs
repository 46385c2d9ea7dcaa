/*
 * Holds one registered notification client: its id, registration time, callback and an error list.
 */
using System;
using System.Collections.Generic;

namespace ElvaRia.Upload.Accelerate.Services.Models
{
    internal class LibraryNotificationClient
    {
        public Guid ID { get; set; }
        public DateTime RegistrationTime { get; set; }
        public List<Exception> Errors { get; set; }
        public INotificationServiceCallback CallbackReference { get; set; }
        public LibraryNotificationClient()
        {
            // The list starts empty, so errors can be added without a null check.
            Errors = new List<Exception>();
        }
    }
}
