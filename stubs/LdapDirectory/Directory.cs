// Stand-in for an LDAP directory (Active Directory or eDirectory): the entries of a small users and
// groups tree, read from LDIF or added by a test, and the LDAP filter matching on them.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace LdapDirectory
{
    public sealed class Entry
    {
        public string Dn;
        public readonly Dictionary<string, List<byte[]>> Attributes = new Dictionary<string, List<byte[]>>(StringComparer.OrdinalIgnoreCase);

        public Entry(string dn) { Dn = dn; }

        public Entry Add(string name, params string[] values)
        {
            foreach (string v in values) AddBytes(name, Encoding.UTF8.GetBytes(v));
            return this;
        }

        public Entry AddBytes(string name, byte[] value)
        {
            List<byte[]> list;
            if (!Attributes.TryGetValue(name, out list)) Attributes[name] = list = new List<byte[]>();
            list.Add(value);
            return this;
        }

        /// <summary>The values of an attribute; distinguishedName is the entry's DN unless stored.</summary>
        public List<byte[]> Values(string name)
        {
            List<byte[]> list;
            if (Attributes.TryGetValue(name, out list)) return list;
            if (string.Equals(name, "distinguishedName", StringComparison.OrdinalIgnoreCase))
                return new List<byte[]> { Encoding.UTF8.GetBytes(Dn) };
            return null;
        }

        public string First(string name)
        {
            var v = Values(name);
            return v == null || v.Count == 0 ? null : Encoding.UTF8.GetString(v[0]);
        }
    }

    /// <summary>The tree: entries in the order they were added.</summary>
    public sealed class DirectoryData
    {
        public readonly List<Entry> Entries = new List<Entry>();

        public Entry Add(string dn)
        {
            var e = new Entry(dn);
            lock (Entries) Entries.Add(e);
            return e;
        }

        public Entry Find(string dn)
        {
            string n = NormalizeDn(dn);
            lock (Entries) return Entries.FirstOrDefault(e => NormalizeDn(e.Dn) == n);
        }

        /// <summary>
        /// Reads LDIF content records: "dn: ..." then "attr: value" or "attr:: base64" lines,
        /// records apart by a blank line, continuation lines starting with a space, '#' comments.
        /// </summary>
        public static DirectoryData FromLdif(string text)
        {
            var data = new DirectoryData();
            var lines = new List<string>();
            foreach (string raw in text.Replace("\r", "").Split('\n'))
            {
                if (raw.StartsWith(" ") && lines.Count > 0) lines[lines.Count - 1] += raw.Substring(1);
                else lines.Add(raw);
            }
            Entry current = null;
            foreach (string line in lines)
            {
                if (line.Trim().Length == 0) { current = null; continue; }
                if (line.StartsWith("#")) continue;
                int colon = line.IndexOf(':');
                if (colon <= 0) throw new FormatException("Bad LDIF line: " + line);
                string name = line.Substring(0, colon).Trim();
                bool base64 = colon + 1 < line.Length && line[colon + 1] == ':';
                string value = line.Substring(colon + (base64 ? 2 : 1)).Trim();
                if (string.Equals(name, "dn", StringComparison.OrdinalIgnoreCase)) { current = data.Add(value); continue; }
                if (current == null) throw new FormatException("Attribute before dn: " + line);
                if (base64) current.AddBytes(name, Convert.FromBase64String(value)); else current.Add(name, value);
            }
            return data;
        }

        public static string NormalizeDn(string dn)
        {
            if (dn == null) return "";
            var parts = new List<string>();
            var sb = new StringBuilder();
            for (int i = 0; i < dn.Length; i++)
            {
                char c = dn[i];
                if (c == '\\' && i + 1 < dn.Length) { sb.Append(c).Append(dn[++i]); continue; }
                if (c == ',' || c == ';') { parts.Add(NormalizeRdn(sb.ToString())); sb.Clear(); continue; }
                sb.Append(c);
            }
            if (sb.ToString().Trim().Length > 0 || parts.Count > 0) parts.Add(NormalizeRdn(sb.ToString()));
            return string.Join(",", parts);
        }

        private static string NormalizeRdn(string rdn)
        {
            int eq = rdn.IndexOf('=');
            if (eq < 0) return rdn.Trim().ToLowerInvariant();
            return rdn.Substring(0, eq).Trim().ToLowerInvariant() + "=" + rdn.Substring(eq + 1).Trim().ToLowerInvariant();
        }

        /// <summary>Whether the entry lies in the scope (0 base, 1 one level, 2 subtree) of the base DN.</summary>
        public static bool InScope(Entry e, string baseDn, int scope)
        {
            string dn = NormalizeDn(e.Dn), b = NormalizeDn(baseDn);
            if (scope == 0) return dn == b;
            bool below = b.Length == 0 ? dn.Length > 0 : dn.EndsWith("," + b);
            if (!below) return scope == 2 && dn == b;
            if (scope == 1)
            {
                string rest = b.Length == 0 ? dn : dn.Substring(0, dn.Length - b.Length - 1);
                return NormalizeDn(rest).Split(',').Length == 1;
            }
            return true;
        }

        // ---- filters (RFC 4511 4.5.1) ----
        public static bool Matches(Entry e, BerNode f)
        {
            switch (f.Tag)
            {
                case 0xA0: return f.Children.All(c => Matches(e, c));
                case 0xA1: return f.Children.Any(c => Matches(e, c));
                case 0xA2: return !Matches(e, f.Children[0]);
                case 0xA3:
                case 0xA8: return AnyValue(e, f.Children[0].Text, v => ValueEquals(f.Children[0].Text, v, f.Children[1].Text));
                case 0xA5: return AnyValue(e, f.Children[0].Text, v => Compare(v, f.Children[1].Text) >= 0);
                case 0xA6: return AnyValue(e, f.Children[0].Text, v => Compare(v, f.Children[1].Text) <= 0);
                case 0x87: return string.Equals(f.Text, "objectClass", StringComparison.OrdinalIgnoreCase) || e.Values(f.Text) != null;
                case 0xA4: return AnyValue(e, f.Children[0].Text, v => Substrings(v, f.Children[1]));
                default: return false;
            }
        }

        private static bool AnyValue(Entry e, string attr, Func<string, bool> test)
        {
            var values = e.Values(attr);
            return values != null && values.Any(v => test(Encoding.UTF8.GetString(v)));
        }

        /// <summary>
        /// Case-insensitive; DN values compare in normal form. objectCategory also matches the name of
        /// its first RDN, as Active Directory takes "objectCategory=Group" for CN=Group,CN=Schema,...
        /// </summary>
        private static bool ValueEquals(string attr, string stored, string asserted)
        {
            if (string.Equals(stored, asserted, StringComparison.OrdinalIgnoreCase)) return true;
            if (stored.Contains("=") && asserted.Contains("=") && NormalizeDn(stored) == NormalizeDn(asserted)) return true;
            if (string.Equals(attr, "objectCategory", StringComparison.OrdinalIgnoreCase) && stored.Contains("="))
            {
                string first = NormalizeDn(stored).Split(',')[0];
                return first.Substring(first.IndexOf('=') + 1) == asserted.Trim().ToLowerInvariant();
            }
            return false;
        }

        private static int Compare(string a, string b)
        {
            long x, y;
            if (long.TryParse(a, out x) && long.TryParse(b, out y)) return x.CompareTo(y);
            return string.Compare(a, b, StringComparison.OrdinalIgnoreCase);
        }

        private static bool Substrings(string value, BerNode parts)
        {
            string v = value.ToLowerInvariant();
            int pos = 0;
            foreach (BerNode p in parts.Children)
            {
                string s = p.Text.ToLowerInvariant();
                if (p.Tag == 0x80) { if (!v.StartsWith(s)) return false; pos = s.Length; }
                else if (p.Tag == 0x81) { int i = v.IndexOf(s, pos, StringComparison.Ordinal); if (i < 0) return false; pos = i + s.Length; }
                else if (p.Tag == 0x82) { if (v.Length - s.Length < pos || !v.EndsWith(s)) return false; }
            }
            return true;
        }

        public static string FilterText(BerNode f)
        {
            switch (f.Tag)
            {
                case 0xA0: return "(&" + string.Concat(f.Children.Select(FilterText)) + ")";
                case 0xA1: return "(|" + string.Concat(f.Children.Select(FilterText)) + ")";
                case 0xA2: return "(!" + FilterText(f.Children[0]) + ")";
                case 0xA3: return "(" + f.Children[0].Text + "=" + f.Children[1].Text + ")";
                case 0xA5: return "(" + f.Children[0].Text + ">=" + f.Children[1].Text + ")";
                case 0xA6: return "(" + f.Children[0].Text + "<=" + f.Children[1].Text + ")";
                case 0xA8: return "(" + f.Children[0].Text + "~=" + f.Children[1].Text + ")";
                case 0x87: return "(" + f.Text + "=*)";
                case 0xA4:
                    var sb = new StringBuilder("(" + f.Children[0].Text + "=");
                    bool initial = f.Children[1].Children.Count > 0 && f.Children[1].Children[0].Tag == 0x80;
                    if (!initial) sb.Append('*');
                    foreach (var p in f.Children[1].Children) sb.Append(p.Text).Append(p.Tag == 0x82 ? "" : "*");
                    return sb.Append(")").ToString();
                default: return "(?" + f.Tag.ToString("X2") + ")";
            }
        }
    }
}
