Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace bralano.xupws
    
    ''' <summary>
    ''' Shutdown completion carries no result, so it uses the plain AsyncCompletedEventArgs.
    ''' </summary>
    Public Delegate Sub shutdownCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    ''' <summary>
    ''' The other completions pass their results in their own argument types.
    ''' </summary>
    Public Delegate Sub startupCompletedEventHandler(ByVal sender As Object, ByVal e As startupCompletedEventArgs)
    
    Public Delegate Sub checkStatusCompletedEventHandler(ByVal sender As Object, ByVal e As checkStatusCompletedEventArgs)
    
    Public Delegate Sub sendEventCompletedEventHandler(ByVal sender As Object, ByVal e As sendEventCompletedEventArgs)
    
End Namespace
