/*
 * Serializable data item holding a path string and an arbitrary tag, both overridable.
 */
using System;

namespace ElvaRia.PlayerComponent.Model
{
    [Serializable()]
    public class DataEntry
    {
        #region Properties

        public virtual object Tag
        {
            get;
            set;
        }

        public virtual string DataPath
        {
            get;
            set;
        }
        #endregion
    }
}
