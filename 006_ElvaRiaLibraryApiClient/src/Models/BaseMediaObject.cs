/*
 * Adds a name, creation, modification and deletion times and a type string to graph objects; the
 * two nullable dates stay null until set.
 */
using System;

namespace ElvaRia.Library.Api.Client.Models
{
    public abstract class BaseMediaObject : BaseGraphObject
    {
        #region Properties

        public virtual string Name { get; set; }

        public virtual DateTime DateCreated { get; set; }

        public DateTime? DateModified { get; set; }

        public DateTime? DateDeleted { get; set; }

        public string Type { get; set; }
        #endregion Properties

    }
}
