/*
 * Holds the device record that RegisterDevice parses from a 200 response: the inherited name plus
 * identifiers, token, customer, timestamps and a deletion flag.
 */
using System;
using ElvaRia.LocalCache.ApiClient.Models.Primitives;

namespace ElvaRia.LocalCache.ApiClient.Models
{
    public class DeviceViewModel : BaseDevice
    {
        public ulong DeviceId { get; set; }

        public string Token { get; set; }

        public ulong CustomerId { get; set; }

        public DateTime DateCreated { get; set; }

        public DateTime DateModified { get; set; }

        public DateTime DateDeleted { get; set; }

        public bool Deleted { get; set; }
    }
}
