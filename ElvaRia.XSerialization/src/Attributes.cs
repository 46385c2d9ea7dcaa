using System;

namespace ElvaRia.XSerialization
{
    /// <summary>Marks a class that XSerializer writes as an element of this name.</summary>
    [AttributeUsage(AttributeTargets.Class, Inherited = false)]
    public sealed class XSerializableAttribute : Attribute
    {
        public XSerializableAttribute(string name)
        {
            Name = name;
        }

        public string Name { get; private set; }

        /// <summary>The XML namespace of the element and its child elements.</summary>
        public string NamespaceUri { get; set; }
    }

    /// <summary>Writes a field or property of simple type as an XML attribute.</summary>
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
    public sealed class XAttributeAttribute : Attribute
    {
        public XAttributeAttribute(string name)
        {
            Name = name;
        }

        public string Name { get; private set; }
    }

    /// <summary>Writes a field or property as a child element (an object's members, or a simple value as text).</summary>
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
    public sealed class XElementAttribute : Attribute
    {
        public XElementAttribute(string name)
        {
            Name = name;
        }

        public string Name { get; private set; }
    }

    /// <summary>Writes an array or collection as a child element holding one element per item.</summary>
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
    public sealed class XArrayAttribute : Attribute
    {
        /// <summary>The container element's name; the member's name when not set.</summary>
        public string Name { get; set; }
    }

    /// <summary>Names the item elements of an XArray member and the type they are read as.</summary>
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field, AllowMultiple = true)]
    public sealed class XArrayItemAttribute : Attribute
    {
        /// <summary>The item element's name; the item type's XSerializable name when not set.</summary>
        public string Name { get; set; }

        /// <summary>The item type; the collection's element type when not set.</summary>
        public Type Type { get; set; }
    }
}
