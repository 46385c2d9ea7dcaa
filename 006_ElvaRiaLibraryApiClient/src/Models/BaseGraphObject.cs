/*
 * Root of the model objects: an unsigned 64-bit id, a deleted flag, a type number and a byte
 * status.
 */
using System;

namespace ElvaRia.Library.Api.Client.Models
{
    public class BaseGraphObject {
        #region Properties

        public UInt64 Id { get; set; }

        public Boolean Deleted { get; set; }

        public int TypeId { get; set; }

        public byte Status { get; set; }

        #endregion Properties

    }
}
