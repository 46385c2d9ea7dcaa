using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Serialization;

namespace ElvaRia.XSerialization
{
    /// <summary>
    /// Writes objects of an [XSerializable] class to LINQ-to-XML elements and reads them back.
    /// Only fields and properties marked [XAttribute], [XElement] or [XArray] take part, those of
    /// base classes included; non-public setters and fields are used as well. Null values are left
    /// out, and absent attributes or elements leave the member as the constructor set it.
    /// </summary>
    public class XSerializer
    {
        readonly Type _type;

        public XSerializer(Type type)
        {
            if (type == null)
                throw new ArgumentNullException("type");
            GetSerializable(type);
            _type = type;
        }

        public XElement Serialize(object obj)
        {
            return Serialize(obj, null);
        }

        /// <summary>
        /// Returns the object as an element named by its type's XSerializable name. The prefixes in
        /// <paramref name="namespaces"/>, when given, are declared on that element.
        /// </summary>
        public XElement Serialize(object obj, XmlSerializerNamespaces namespaces)
        {
            if (obj == null)
                throw new ArgumentNullException("obj");
            XSerializableAttribute serializable = GetSerializable(_type);
            XNamespace ns = GetNamespace(_type, XNamespace.None);
            var element = new XElement(ns + serializable.Name);
            if (namespaces != null)
            {
                foreach (XmlQualifiedName name in namespaces.ToArray())
                {
                    if (!string.IsNullOrEmpty(name.Name))
                        element.SetAttributeValue(XNamespace.Xmlns + name.Name, name.Namespace);
                }
            }
            WriteMembers(element, obj, ns);
            return element;
        }

        /// <summary>Reads an element written by Serialize; its local name must be the type's XSerializable name.</summary>
        public object Deserialize(XElement element)
        {
            if (element == null)
                throw new ArgumentNullException("element");
            XSerializableAttribute serializable = GetSerializable(_type);
            if (element.Name.LocalName != serializable.Name)
                throw new InvalidOperationException(string.Format("Element '{0}' is not the element '{1}' of type {2}.", element.Name.LocalName, serializable.Name, _type.FullName));
            return ReadObject(element, _type);
        }

        static XSerializableAttribute GetSerializable(Type type)
        {
            var serializable = (XSerializableAttribute)Attribute.GetCustomAttribute(type, typeof(XSerializableAttribute), false);
            if (serializable == null)
                throw new InvalidOperationException(string.Format("Type {0} is not XSerializable.", type.FullName));
            if (string.IsNullOrEmpty(serializable.Name))
                throw new InvalidOperationException(string.Format("Type {0} is missing its element name.", type.FullName));
            return serializable;
        }

        static XNamespace GetNamespace(Type type, XNamespace fallback)
        {
            var serializable = (XSerializableAttribute)Attribute.GetCustomAttribute(type, typeof(XSerializableAttribute), false);
            return serializable != null && serializable.NamespaceUri != null ? XNamespace.Get(serializable.NamespaceUri) : fallback;
        }

        #region members

        /// <summary>The marked fields and properties of a type and its base types, base first, in declaration order.</summary>
        static IEnumerable<MemberInfo> GetMembers(Type type)
        {
            var chain = new List<Type>();
            for (Type t = type; t != null && t != typeof(object); t = t.BaseType)
                chain.Insert(0, t);
            const BindingFlags flags = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly;
            return chain.SelectMany(t => t.GetFields(flags).Cast<MemberInfo>().Concat(t.GetProperties(flags))
                .Where(m => m.IsDefined(typeof(XAttributeAttribute), false) || m.IsDefined(typeof(XElementAttribute), false) || m.IsDefined(typeof(XArrayAttribute), false))
                .OrderBy(m => m.MetadataToken));
        }

        static Type MemberType(MemberInfo member)
        {
            return member is FieldInfo ? ((FieldInfo)member).FieldType : ((PropertyInfo)member).PropertyType;
        }

        static object GetValue(MemberInfo member, object obj)
        {
            return member is FieldInfo ? ((FieldInfo)member).GetValue(obj) : ((PropertyInfo)member).GetValue(obj, null);
        }

        static bool CanSet(MemberInfo member)
        {
            return member is FieldInfo ? !((FieldInfo)member).IsInitOnly : ((PropertyInfo)member).GetSetMethod(true) != null;
        }

        static void SetValue(MemberInfo member, object obj, object value)
        {
            if (member is FieldInfo)
                ((FieldInfo)member).SetValue(obj, value);
            else
                ((PropertyInfo)member).GetSetMethod(true).Invoke(obj, new[] { value });
        }

        static T GetAttribute<T>(MemberInfo member) where T : Attribute
        {
            return (T)Attribute.GetCustomAttribute(member, typeof(T), false);
        }

        static XElement FindElement(XElement parent, XNamespace ns, string name)
        {
            return parent.Element(ns + name) ?? parent.Elements().FirstOrDefault(e => e.Name.LocalName == name);
        }

        #endregion

        #region write

        static void WriteMembers(XElement element, object obj, XNamespace ns)
        {
            foreach (MemberInfo member in GetMembers(obj.GetType()))
            {
                object value = GetValue(member, obj);
                if (value == null)
                    continue;
                XAttributeAttribute attribute = GetAttribute<XAttributeAttribute>(member);
                XElementAttribute child = GetAttribute<XElementAttribute>(member);
                XArrayAttribute array = GetAttribute<XArrayAttribute>(member);
                if (attribute != null)
                {
                    element.SetAttributeValue(attribute.Name, ToText(value));
                }
                else if (child != null)
                {
                    element.Add(WriteValue(ns + child.Name, value, ns));
                }
                else if (array != null)
                {
                    var items = GetItemAttributes(member);
                    var container = new XElement(ns + (array.Name ?? member.Name));
                    foreach (object item in (IEnumerable)value)
                    {
                        if (item == null)
                            continue;
                        XArrayItemAttribute itemAttribute = items.FirstOrDefault(i => i.Type == item.GetType())
                            ?? items.FirstOrDefault(i => i.Type == null || i.Type.IsInstanceOfType(item));
                        string itemName = itemAttribute != null && itemAttribute.Name != null ? itemAttribute.Name : GetSerializable(item.GetType()).Name;
                        container.Add(WriteValue(ns + itemName, item, ns));
                    }
                    element.Add(container);
                }
            }
        }

        static XElement WriteValue(XName name, object value, XNamespace ns)
        {
            if (IsSimple(value.GetType()))
                return new XElement(name, ToText(value));
            var element = new XElement(name);
            WriteMembers(element, value, GetNamespace(value.GetType(), ns));
            return element;
        }

        static XArrayItemAttribute[] GetItemAttributes(MemberInfo member)
        {
            return (XArrayItemAttribute[])Attribute.GetCustomAttributes(member, typeof(XArrayItemAttribute), false);
        }

        #endregion

        #region read

        static object ReadObject(XElement element, Type type)
        {
            object obj = Activator.CreateInstance(type, true);
            XNamespace ns = element.Name.Namespace;
            foreach (MemberInfo member in GetMembers(type))
            {
                Type memberType = MemberType(member);
                XAttributeAttribute attribute = GetAttribute<XAttributeAttribute>(member);
                XElementAttribute child = GetAttribute<XElementAttribute>(member);
                XArrayAttribute array = GetAttribute<XArrayAttribute>(member);
                if (attribute != null)
                {
                    XAttribute xattribute = element.Attribute(attribute.Name);
                    if (xattribute != null && CanSet(member))
                        SetValue(member, obj, FromText(xattribute.Value, memberType));
                }
                else if (child != null)
                {
                    XElement xelement = FindElement(element, ns, child.Name);
                    if (xelement != null && CanSet(member))
                        SetValue(member, obj, ReadValue(xelement, memberType));
                }
                else if (array != null)
                {
                    XElement container = FindElement(element, ns, array.Name ?? member.Name);
                    if (container != null)
                        ReadArray(container, member, obj, memberType);
                }
            }
            return obj;
        }

        static object ReadValue(XElement element, Type type)
        {
            return IsSimple(type) ? FromText(element.Value, type) : ReadObject(element, type);
        }

        /// <summary>
        /// Arrays are created and set; other collections (List&lt;T&gt;, Collection&lt;T&gt;, ...)
        /// are filled through their Add method, the one the object already holds when it has no setter.
        /// </summary>
        static void ReadArray(XElement container, MemberInfo member, object obj, Type memberType)
        {
            Type elementType = memberType.IsArray ? memberType.GetElementType() : GetCollectionItemType(memberType);
            XArrayItemAttribute[] items = GetItemAttributes(member);
            var values = new List<object>();
            foreach (XElement itemElement in container.Elements())
            {
                XArrayItemAttribute itemAttribute = items.FirstOrDefault(i => i.Name == itemElement.Name.LocalName) ?? items.FirstOrDefault();
                Type itemType = itemAttribute != null && itemAttribute.Type != null ? itemAttribute.Type : elementType;
                values.Add(ReadValue(itemElement, itemType));
            }

            if (memberType.IsArray)
            {
                Array result = Array.CreateInstance(elementType, values.Count);
                for (int i = 0; i < values.Count; i++)
                    result.SetValue(values[i], i);
                SetValue(member, obj, result);
                return;
            }

            object collection = GetValue(member, obj);
            if (collection == null)
            {
                collection = Activator.CreateInstance(memberType, true);
                SetValue(member, obj, collection);
            }
            MethodInfo add = typeof(ICollection<>).MakeGenericType(elementType).GetMethod("Add");
            foreach (object value in values)
                add.Invoke(collection, new[] { value });
        }

        static Type GetCollectionItemType(Type type)
        {
            Type collection = type.IsGenericType && type.GetGenericTypeDefinition() == typeof(ICollection<>) ? type
                : type.GetInterfaces().FirstOrDefault(i => i.IsGenericType && i.GetGenericTypeDefinition() == typeof(ICollection<>));
            if (collection == null)
                throw new InvalidOperationException(string.Format("Type {0} is neither an array nor a collection.", type.FullName));
            return collection.GetGenericArguments()[0];
        }

        #endregion

        #region values

        static bool IsSimple(Type type)
        {
            type = Nullable.GetUnderlyingType(type) ?? type;
            return type.IsPrimitive || type.IsEnum || type == typeof(string) || type == typeof(DateTime) || type == typeof(decimal) || type == typeof(Guid) || type == typeof(TimeSpan);
        }

        static string ToText(object value)
        {
            if (value is bool)
                return XmlConvert.ToString((bool)value);
            if (value is DateTime)
                return XmlConvert.ToString((DateTime)value, XmlDateTimeSerializationMode.RoundtripKind);
            if (value is TimeSpan)
                return XmlConvert.ToString((TimeSpan)value);
            if (value is Enum)
                return value.ToString();
            return Convert.ToString(value, CultureInfo.InvariantCulture);
        }

        static object FromText(string text, Type type)
        {
            Type nullable = Nullable.GetUnderlyingType(type);
            if (nullable != null)
            {
                if (string.IsNullOrEmpty(text))
                    return null;
                type = nullable;
            }
            if (type == typeof(string))
                return text;
            if (type == typeof(bool))
                return text == "1" || string.Equals(text.Trim(), "true", StringComparison.OrdinalIgnoreCase);
            if (type == typeof(DateTime))
            {
                DateTime date;
                return DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out date) ? date : XmlConvert.ToDateTime(text, XmlDateTimeSerializationMode.RoundtripKind);
            }
            if (type == typeof(TimeSpan))
                return XmlConvert.ToTimeSpan(text);
            if (type == typeof(Guid))
                return new Guid(text);
            if (type.IsEnum)
                return Enum.Parse(type, text, true);
            return Convert.ChangeType(text, type, CultureInfo.InvariantCulture);
        }

        #endregion
    }
}
