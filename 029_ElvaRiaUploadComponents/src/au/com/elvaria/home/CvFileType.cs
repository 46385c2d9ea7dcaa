using System;
using System.Xml.Serialization;

namespace ElvaRia.Upload.Components.au.com.elvaria.home {
    using System.Xml.Serialization;
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3761.0")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://home.elvaria.com.au/")]
    public enum CvFileType {
        None,
        Video,
        Cvdb,
    }
}
