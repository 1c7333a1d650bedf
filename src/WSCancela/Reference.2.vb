Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WSCancela
    
    ''' <summary>
    ''' Handler signature for completion of an asynchronous CancelaCFDIs call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub CancelaCFDIsCompletedEventHandler(ByVal sender As Object, ByVal e As CancelaCFDIsCompletedEventArgs)
    
End Namespace
