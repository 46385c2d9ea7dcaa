/*
 * A media object used as a category, overriding Name and DateCreated with its own auto-properties.
 */
using System;

namespace ElvaRia.Library.Api.Client.Models
{
    public class MasterCategory : BaseMediaObject {

        #region Properties

        public override string Name { get; set; }

        public override DateTime DateCreated { get; set; }

        #endregion Properties
    }
}
