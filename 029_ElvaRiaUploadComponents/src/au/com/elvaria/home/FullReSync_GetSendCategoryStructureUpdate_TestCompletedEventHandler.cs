using System.Xml.Serialization;
using System.Web.Services;
using System.Web.Services.Protocols;

namespace ElvaRia.Upload.Components.au.com.elvaria.home {
    using System.Xml.Serialization;
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3761.0")]
    public delegate void FullReSync_GetSendCategoryStructureUpdate_TestCompletedEventHandler(object sender, FullReSync_GetSendCategoryStructureUpdate_TestCompletedEventArgs e);
}
