Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace se.ralvitra.dataservice

    ''' <summary>
    ''' The attribute marks this as generated code; regenerating the web reference replaces this
    ''' file, so hand edits here are lost.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1099.0")>  _
    Public Delegate Sub badbwebstp004CompletedEventHandler(ByVal sender As Object, ByVal e As badbwebstp004CompletedEventArgs)

    ''' <summary>
    ''' Each handler gets its call's outcome through its own typed event arguments in e, not through
    ''' a return value.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1099.0")>  _
    Public Delegate Sub MNbadbwebstp004CompletedEventHandler(ByVal sender As Object, ByVal e As MNbadbwebstp004CompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1099.0")>  _
    Public Delegate Sub TokenValidateCompletedEventHandler(ByVal sender As Object, ByVal e As TokenValidateCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1099.0")>  _
    Public Delegate Sub Tokenbadbwebstp004CompletedEventHandler(ByVal sender As Object, ByVal e As Tokenbadbwebstp004CompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1099.0")>  _
    Public Delegate Sub ValidateCompletedEventHandler(ByVal sender As Object, ByVal e As ValidateCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1099.0")>  _
    Public Delegate Sub GetBawebRetCompletedEventHandler(ByVal sender As Object, ByVal e As GetBawebRetCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1099.0")>  _
    Public Delegate Sub GetBawebErrCompletedEventHandler(ByVal sender As Object, ByVal e As GetBawebErrCompletedEventArgs)
End Namespace
