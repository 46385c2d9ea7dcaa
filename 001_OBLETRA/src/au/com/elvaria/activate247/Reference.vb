' Completion delegate types for the asynchronous calls of a web service client, one per operation:
' Activate, Activate2, Dctivate, Deactivate2 and GetCVCustomerID. Each handler receives the sender
' and an event-args object that carries the call's outcome.
Option Strict On
Option Explicit On


Namespace au.com.elvaria.activate247
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1099.0")>  _
    Public Delegate Sub Activate2CompletedEventHandler(ByVal sender As Object, ByVal e As Activate2CompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1099.0")>  _
    Public Delegate Sub ActivateCompletedEventHandler(ByVal sender As Object, ByVal e As ActivateCompletedEventArgs)
    
    ''' <summary>
    ''' Uses plain AsyncCompletedEventArgs, so handlers get only the error, cancellation and user
    ''' state, with no result value.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1099.0")>  _
    Public Delegate Sub DctivateCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1099.0")>  _
    Public Delegate Sub Deactivate2CompletedEventHandler(ByVal sender As Object, ByVal e As Deactivate2CompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1099.0")>  _
    Public Delegate Sub GetCVCustomerIDCompletedEventHandler(ByVal sender As Object, ByVal e As GetCVCustomerIDCompletedEventArgs)
    
End Namespace
