// 057's precompiled "/Views/Shared/_ProxyForm.cshtml" (_ProxyForm.g.cs, compiled into this assembly) is found by MVC
// only through an assembly-level RazorCompiledItem attribute, which the generated file does not carry.
using Microsoft.AspNetCore.Razor.Hosting;

[assembly: RazorCompiledItem(typeof(AspNetCore.Views_Shared__ProxyForm), "mvc.1.0.view", "/Views/Shared/_ProxyForm.cshtml")]
