#pragma warning disable 1591

namespace AspNetCore
{
    #line hidden
    using System.Threading.Tasks;
    using Microsoft.AspNetCore.Mvc;
    using Microsoft.AspNetCore.Mvc.Razor;
    
    #line 4 "/Views/Shared/_ProxyForm.cshtml"
    using ElvaRia.LocalCache.Web;
    
    #line default
    #line hidden
    [Microsoft.AspNetCore.Razor.Hosting.RazorSourceChecksumAttribute(@"SHA1", @"3e762575ce6c763909860c00b1e59984e120923b", @"/Views/Shared/_ProxyForm.cshtml")]
    public class Views_Shared__ProxyForm : Microsoft.AspNetCore.Mvc.Razor.RazorPage<ElvaRia.LocalCache.Web.Models.ProxyViewModel>
    {
        public override async System.Threading.Tasks.Task ExecuteAsync()
        {
            BeginContext(54, 1, true);
            WriteLiteral("\n");
            EndContext();
#line 2 "/Views/Shared/_ProxyForm.cshtml"
 
    string container = Model.AddConainer ? "white-container" : "full-width";

#line default
#line hidden
            BeginContext(128, 42, true);
            WriteLiteral("\n<div id=\"settings\" style=\"display: none;\"");
            EndContext();
            BeginWriteAttribute("class", " class=\"", 170, "\"", 182, 1);
#line 8 "/Views/Shared/_ProxyForm.cshtml"
WriteAttributeValue("", 178, container, 178, 4, false);

#line default
#line hidden
            EndWriteAttribute();
            BeginContext(183, 982, true);
            WriteLiteral(">\n    <div class=\"address-form\">\n        <label>Proxy Address</label>\n        <input class=\"form-control\" type=\"text\" name=\"http-address\">\n    </div>\n    <div class=\"port-form\">\n        <label>Port</label>\n        <input class=\"form-control\" type=\"text\" name=\"http-port\">\n    </div>\n    <span class=\"input-group\">\n        <input type=\"checkbox\" id=\"proxy-checkbox\" /><label for=\"proxy-checkbox\">Proxy server requires password</label>\n    </span>\n    <div id=\"username-password\">\n        <div class=\"username-form\">\n            <label>Username</label>\n            <input class=\"form-control\" type=\"text\" name=\"username\">\n        </div>\n        <div class=\"password-form\">\n            <label>Password</label>\n            <input class=\"form-control\" type=\"password\" name=\"password\">\n        </div>\n    </div>\n    <button class=\"btn btn-default btn-sm blue\" id=\"save-button\">Save</button>\n    <div class=\"success-message\">\n        <p>Proxy settings saved!</p>        \n    </div>\n</div>\n");
            EndContext();
        }
        [Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.ViewFeatures.IModelExpressionProvider ModelExpressionProvider { get; private set; }
        [Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.IUrlHelper Url { get; private set; }
        [Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.IViewComponentHelper Component { get; private set; }
        [Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.Rendering.IJsonHelper Json { get; private set; }
        [Microsoft.AspNetCore.Mvc.Razor.Internal.RazorInjectAttribute]
        public Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper<ElvaRia.LocalCache.Web.Models.ProxyViewModel> Html { get; private set; }
    }
}
#pragma warning restore 1591
