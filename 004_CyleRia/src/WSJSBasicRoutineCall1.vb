' Declares the handler signatures for completion events of asynchronous web service calls; each
' handler receives the sender and an args object describing the call's outcome.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


''' <summary>
''' Handlers receive an operation-specific args type rather than the plain AsyncCompletedEventArgs.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")>  _
Public Delegate Sub WSJSBasicRoutineCall1CompletedEventHandler(ByVal sender As Object, ByVal e As WSJSBasicRoutineCall1CompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")>  _
Public Delegate Sub WSJSObtainSessionCompletedEventHandler(ByVal sender As Object, ByVal e As WSJSObtainSessionCompletedEventArgs)

''' <summary>
''' Uses the base AsyncCompletedEventArgs, so handlers see only the error, cancellation flag and
''' user state, with no result value.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")>  _
Public Delegate Sub WSReleaseSessionCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
