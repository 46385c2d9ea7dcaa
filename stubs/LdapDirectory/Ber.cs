// Stand-in for an LDAP directory server: the BER (ASN.1) encoding of the LDAPv3 messages it reads
// and writes (RFC 4511), only the parts the server needs.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace LdapDirectory
{
    /// <summary>One BER element: its tag and either its content bytes or its children.</summary>
    public sealed class BerNode
    {
        public int Tag;
        public byte[] Value = new byte[0];
        public List<BerNode> Children = new List<BerNode>();

        public bool Constructed { get { return (Tag & 0x20) != 0; } }
        public string Text { get { return Encoding.UTF8.GetString(Value); } }

        public long Integer
        {
            get
            {
                long v = Value.Length > 0 && (Value[0] & 0x80) != 0 ? -1 : 0;
                foreach (byte b in Value) v = (v << 8) | b;
                return v;
            }
        }

        public static BerNode Read(Stream s)
        {
            int tag = s.ReadByte();
            if (tag < 0) return null;
            int len = s.ReadByte();
            if (len < 0) throw new EndOfStreamException();
            if ((len & 0x80) != 0)
            {
                int n = len & 0x7F; len = 0;
                for (int i = 0; i < n; i++) { int b = s.ReadByte(); if (b < 0) throw new EndOfStreamException(); len = (len << 8) | b; }
            }
            byte[] content = new byte[len];
            for (int off = 0; off < len; )
            {
                int r = s.Read(content, off, len - off);
                if (r <= 0) throw new EndOfStreamException();
                off += r;
            }
            return Parse(tag, content);
        }

        private static BerNode Parse(int tag, byte[] content)
        {
            var node = new BerNode { Tag = tag, Value = content };
            if (node.Constructed)
            {
                var ms = new MemoryStream(content);
                BerNode child;
                while (ms.Position < ms.Length && (child = Read(ms)) != null) node.Children.Add(child);
            }
            return node;
        }

        // ---- writing ----
        public static byte[] Element(int tag, byte[] content)
        {
            var ms = new MemoryStream();
            ms.WriteByte((byte)tag);
            int len = content.Length;
            if (len < 0x80) ms.WriteByte((byte)len);
            else
            {
                var lb = new List<byte>();
                for (int l = len; l > 0; l >>= 8) lb.Insert(0, (byte)(l & 0xFF));
                ms.WriteByte((byte)(0x80 | lb.Count));
                ms.Write(lb.ToArray(), 0, lb.Count);
            }
            ms.Write(content, 0, content.Length);
            return ms.ToArray();
        }

        public static byte[] Sequence(int tag, params byte[][] parts)
        {
            var ms = new MemoryStream();
            foreach (byte[] p in parts) ms.Write(p, 0, p.Length);
            return Element(tag, ms.ToArray());
        }

        public static byte[] Int(int tag, long v)
        {
            var b = new List<byte>();
            do { b.Insert(0, (byte)(v & 0xFF)); v >>= 8; } while (v != 0 && v != -1);
            if (v == 0 && (b[0] & 0x80) != 0) b.Insert(0, 0);
            if (v == -1 && (b[0] & 0x80) == 0) b.Insert(0, 0xFF);
            return Element(tag, b.ToArray());
        }

        public static byte[] Str(string s) { return Element(0x04, Encoding.UTF8.GetBytes(s ?? "")); }
    }
}
