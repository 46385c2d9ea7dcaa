using System;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace ElvaRia.Wizard
{
    /// <summary>
    /// A page of a wizard in the wizardservice section: its name, its type (a page class with a
    /// public parameterless constructor) and the settings element handed to LoadSettings.
    /// </summary>
    public class WizardPageSetting
    {
        [XmlAttribute("name")]
        public string Name { get; set; }

        [XmlAttribute("type")]
        public string TypeName { get; set; }

        /// <summary>
        /// Resolved on every read; an exception when the name cannot be resolved.
        /// </summary>
        public Type Type
        {
            get { return Type.GetType(TypeName, true); }
        }

        [XmlElement("settings")]
        public WizardPageSettingsElement Settings { get; set; }
    }

    /// <summary>
    /// Keeps the settings element as it stands in the configuration, attributes and children
    /// included.
    /// </summary>
    public class WizardPageSettingsElement : IXmlSerializable
    {
        public XElement Element { get; set; }

        public XmlSchema GetSchema()
        {
            return null;
        }

        public void ReadXml(XmlReader reader)
        {
            Element = (XElement)XNode.ReadFrom(reader);
        }

        public void WriteXml(XmlWriter writer)
        {
            foreach (XAttribute attribute in Element.Attributes())
            {
                writer.WriteAttributeString(attribute.Name.LocalName, attribute.Name.NamespaceName, attribute.Value);
            }
            foreach (XNode node in Element.Nodes())
            {
                node.WriteTo(writer);
            }
        }
    }
}
