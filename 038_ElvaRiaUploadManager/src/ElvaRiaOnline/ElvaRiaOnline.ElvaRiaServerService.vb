Option Strict On 
Option Explicit On 

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace ElvaRiaOnline
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408")>  _
    Public Delegate Sub GetStatsReportCompletedEventHandler(ByVal sender As Object, ByVal e As GetStatsReportCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408")>  _
    Public Delegate Sub LoginCompletedEventHandler(ByVal sender As Object, ByVal e As LoginCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408")>  _
    Public Delegate Sub UpdateVideoLibaryForSchoolCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateVideoLibaryForSchoolCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408")>  _
    Public Delegate Sub UpdateVideoLibaryForSchoolInFullCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateVideoLibaryForSchoolInFullCompletedEventArgs)
    
End Namespace
