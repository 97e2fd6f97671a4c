' Declares event-handler delegate types for the asynchronous completion callbacks of SOAP client
' proxies built on System.Web.Services, with one small group per namespace. Each delegate takes
' the sender and a typed event-args object from its own namespace, which carries the finished
' call's outcome. Several namespaces reuse the same delegate name, so the namespace alone decides
' which event-args type a handler must accept. Option Strict Off permits late binding and implicit
' narrowing conversions throughout the file.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace webservice.NFeAutorizacaoParana
    
    ''' <summary>
    ''' A handler with this signature fits only this namespace's event-args type. The same-named
    ''' delegate in NFeAutorizacaoParana4 is a separate type, so handlers cannot be moved between
    ''' the two.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408")>  _
    Public Delegate Sub nfeAutorizacaoLoteCompletedEventHandler(ByVal sender As Object, ByVal e As nfeAutorizacaoLoteCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408")>  _
    Public Delegate Sub nfeAutorizacaoLoteZipCompletedEventHandler(ByVal sender As Object, ByVal e As nfeAutorizacaoLoteZipCompletedEventArgs)
    
End Namespace

Namespace webservice.NFeAutorizacaoParana4
    
    ''' <summary>
    ''' GeneratedCodeAttribute only tags the delegate as tool-produced. It does not change how
    ''' handlers are invoked.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub nfeAutorizacaoLoteCompletedEventHandler(ByVal sender As Object, ByVal e As nfeAutorizacaoLoteCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub nfeAutorizacaoLoteZipCompletedEventHandler(ByVal sender As Object, ByVal e As nfeAutorizacaoLoteZipCompletedEventArgs)
    
End Namespace

Namespace webservice.NFeRetAutorizacao
    
    ''' <summary>
    ''' This namespace and NFeRetAutorizacaoParana4 both declare
    ''' nfeRetAutorizacaoLoteCompletedEventHandler. They remain distinct, incompatible types.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub nfeRetAutorizacaoLoteCompletedEventHandler(ByVal sender As Object, ByVal e As nfeRetAutorizacaoLoteCompletedEventArgs)
    
End Namespace

Namespace webservice.NFeRetAutorizacaoParana
    
    ''' <summary>
    ''' This name lacks "Lote", unlike the other result delegates, so subscribing code must use the
    ''' exact name declared in this namespace.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408")>  _
    Public Delegate Sub nfeRetAutorizacaoCompletedEventHandler(ByVal sender As Object, ByVal e As nfeRetAutorizacaoCompletedEventArgs)
    
End Namespace

Namespace webservice.NFeRetAutorizacaoParana4
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub nfeRetAutorizacaoLoteCompletedEventHandler(ByVal sender As Object, ByVal e As nfeRetAutorizacaoLoteCompletedEventArgs)
    
End Namespace

Namespace webservice.NfeConsultaProtocolo
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408")>  _
    Public Delegate Sub nfeConsultaNF2CompletedEventHandler(ByVal sender As Object, ByVal e As nfeConsultaNF2CompletedEventArgs)
    
End Namespace

Namespace webservice.NfeInutilizacao
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408")>  _
    Public Delegate Sub nfeInutilizacaoNF2CompletedEventHandler(ByVal sender As Object, ByVal e As nfeInutilizacaoNF2CompletedEventArgs)
    
End Namespace

Namespace webservice.NfeInutilizacaoParana4
    
    ''' <summary>
    ''' This name ends in NF rather than the NF2 used in NfeInutilizacao, so code switching between
    ''' the namespaces must change both the delegate and the event-args type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub nfeInutilizacaoNFCompletedEventHandler(ByVal sender As Object, ByVal e As nfeInutilizacaoNFCompletedEventArgs)
    
End Namespace

Namespace webservice.NfeStatusServico
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408")>  _
    Public Delegate Sub nfeStatusServicoNF2CompletedEventHandler(ByVal sender As Object, ByVal e As nfeStatusServicoNF2CompletedEventArgs)
    
End Namespace
