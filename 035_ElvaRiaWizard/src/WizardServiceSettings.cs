/*
 * Maps the wizardservice configuration section onto plain classes with XmlSerializer: a list of
 * wizards, each with a name, a title, an optional data type name and ordered pages.
 * WizardServiceSettingsHandler is the configuration section handler that performs the
 * deserialization, and elements must be in the Consts.WizardNamespace namespace.
 */
using System;
using System.Configuration;
using System.Xml;
using System.Xml.Serialization;

namespace ElvaRia.Wizard {
    [XmlRoot("wizardservice", Namespace = Consts.WizardNamespace)]
    public class WizardServiceSetting {
        [XmlArray("wizards")]
        [XmlArrayItem("wizard", typeof(WizardSetting))]
        public WizardSetting[] Wizards { get; set; }

        [XmlAttribute("version")]
        public int Version { get; set; }

        public WizardServiceSetting() {
            // Wizards starts as an empty array rather than null.
            Wizards = new WizardSetting[0];
        }
    }

    public class WizardSetting {
        [XmlAttribute("name")]
        public string Name { get; set; }

        [XmlAttribute("dataType")]
        public string DataTypeName { get; set; }

        /// <summary>
        /// Resolved on every read: null for an empty name, otherwise Type.GetType is told to throw,
        /// rather than return null, when the name cannot be resolved.
        /// </summary>
        public Type DataType {
            get {
                if (string.IsNullOrEmpty(DataTypeName)) {
                    return null;
                }
                return Type.GetType(DataTypeName, true);
            }
        }

        [XmlArray("pages")]
        [XmlArrayItem("page", typeof(WizardPageSetting))]
        public WizardPageSetting[] Pages { get; set; }

        [XmlAttribute("title")]
        public string Title { get; set; }

        public WizardSetting() {
            Pages = new WizardPageSetting[0];
        }
    }

    public class WizardServiceSettingsHandler : IConfigurationSectionHandler {
        #region IConfigurationSectionHandler Members

        /// <summary>
        /// Ignores parent and context and deserializes only the section's own subtree, producing a
        /// new WizardServiceSetting on each call.
        /// </summary>
        public object Create(object parent, object configContext, XmlNode section) {
            XmlSerializer serializer = new XmlSerializer(typeof(WizardServiceSetting));
            XmlReader reader = section.CreateNavigator().ReadSubtree();
            object config = serializer.Deserialize(reader);
            reader.Close();
            return config;
        }

        #endregion
    }
}
