/*
 * Groups keyed elements from several sets. Every distinct key yields one group; its members are
 * the keys found in any set that contains that key, and each member holds all elements with its
 * key from those sets. Results are lazy LINQ queries, so the sets are read again whenever groups
 * or members are enumerated.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElvaRia.Data.Local.Grouping
{
    public class AffinityGroupMaker
    {
        public static IEnumerable<TGROUP> Group<TKEY, TRAWDATA, TRAWDATASET, TMEMBER, TGROUP>(IEnumerable<TRAWDATASET> sets)
            where TRAWDATA : IObjectWithKey<TKEY>
            where TRAWDATASET : IObjectSet<TKEY, TRAWDATA>
            where TMEMBER : IAffinityGroupMember<TKEY, TRAWDATA>, new()
            where TGROUP : IAffinityGroup<TKEY, TRAWDATA, TMEMBER>, new()
        {
            return sets.SelectMany(set => set.Elements, (set, element) => element.Key)
                .Distinct()
                .Select(key => 
                {
                    TGROUP group = new TGROUP();
                    group.Key = key;
                    // Example: sets A{1,2} and B{2,3} give groups 1, 2 and 3; group 2 draws on
                    // both sets, so its members are 1, 2 (with elements from A and B) and 3.
                    group.Members = AffinityGroupMaker.GetAffinityGroupMembers<TKEY, TRAWDATA, TRAWDATASET, TMEMBER>(key, sets);
                    return group;
                });
        }

        private static IEnumerable<TMEMBER> GetAffinityGroupMembers<TKEY, TRAWDATA, TRAWDATASET, TMEMBER>(TKEY key, IEnumerable<TRAWDATASET> sets)
            where TRAWDATA : IObjectWithKey<TKEY>
            where TRAWDATASET : IObjectSet<TKEY, TRAWDATA>
            where TMEMBER : IAffinityGroupMember<TKEY, TRAWDATA>, new()
        {
            var elements = sets.Where(set=>set.Elements.Where(e => { return e.Key.Equals(key); }).Count() > 0).SelectMany(set => set.Elements, (set, element) => element);
            // Joining the distinct keys back to the elements and grouping by key puts every
            // element with a key into one member, duplicates included.
            return elements.Select(e => e.Key).Distinct().Join(elements, selectedKey => selectedKey, element => element.Key, (selectedKey, element) => new { selectedKey = selectedKey, element = element }).GroupBy(a => a.selectedKey, a => a.element).Select(keyGroup => {
                TMEMBER member = new TMEMBER();
                member.Key = keyGroup.Key;
                member.Elements = keyGroup;
                return member;
            });
        }
    }
}
