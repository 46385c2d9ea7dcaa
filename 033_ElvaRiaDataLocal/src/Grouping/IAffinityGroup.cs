using System.Collections.Generic;

namespace ElvaRia.Data.Local.Grouping
{
    /// <summary>
    /// Each element exposes its own Key. Nothing here requires it to match the member's Key.
    /// </summary>
    public interface IAffinityGroupMember<TKEY, TRAWDATA>
        where TRAWDATA : IObjectWithKey<TKEY>
    {
        /// <summary>
        /// Key of the data set.
        /// </summary>
        TKEY Key { get; set; }
        /// <summary>
        /// Element container: a set of raw data.
        /// </summary>
        IEnumerable<TRAWDATA> Elements { get; set; }
    }

    /// <summary>
    /// Two levels: a group holds members, and each member holds raw items, all keyed by TKEY.
    /// </summary>
    public interface IAffinityGroup<TKEY, TRAWDATA, TMEMBER>
        where TRAWDATA : IObjectWithKey<TKEY>
        where TMEMBER : IAffinityGroupMember<TKEY, TRAWDATA>
    {
        /// <summary>
        /// Key of the data set.
        /// </summary>
        TKEY Key { get; set; }
        /// <summary>
        /// Element container: a set of data sets.
        /// </summary>
        IEnumerable<TMEMBER> Members { get; set; }
    }

    public interface IObjectSet<TKEY, TRAWDATA>
        where TRAWDATA : IObjectWithKey<TKEY>
    {
        /// <summary>
        /// A concrete List, unlike the group interfaces, so callers can change it in place.
        /// </summary>
        List<TRAWDATA> Elements { get; set; }
    }

    public interface IObjectWithKey<TKEY>
    {
        TKEY Key { get; set; }
    }
}
