Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsMDFeConsulta
    
    ''' <summary>
    ''' Each MDFe service has its own namespace and its own completion delegate, and the e type
    ''' always comes from that same namespace.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")>  _
    Public Delegate Sub mdfeConsultaMDFCompletedEventHandler(ByVal sender As Object, ByVal e As mdfeConsultaMDFCompletedEventArgs)
    
End Namespace

Namespace wsMDFeConsultaNaoEncerrados
    
    ''' <summary>
    ''' Completion delegate for mdfeConsNaoEnc; the handler receives the args class declared just
    ''' below.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")>  _
    Public Delegate Sub mdfeConsNaoEncCompletedEventHandler(ByVal sender As Object, ByVal e As mdfeConsNaoEncCompletedEventArgs)
    
    ''' <summary>
    ''' Holds the result array and the error or cancel state of a finished asynchronous
    ''' mdfeConsNaoEnc call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")>  _
    Public Class mdfeConsNaoEncCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Response values in order; Result reads only index 0.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly builds these; the base class keeps exception,
        ''' cancelled and userState.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Only the array reference is stored, so later changes to that array show through
            ' Result.
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Reading this after a failed or cancelled call throws rather than returning Nothing.
        ''' </summary>
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws the stored exception wrapped in a TargetInvocationException, or an
                ' InvalidOperationException when the call was cancelled.
                Me.RaiseExceptionIfNecessary
                ' Under Option Strict Off this is a runtime cast, and a value at index 0 that is
                ' not an XmlNode raises InvalidCastException.
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
    
End Namespace

Namespace wsMDFeRecepcao
    
    ''' <summary>
    ''' mdfeRecepcaoLote and mdfeRetRecepcao complete through separate delegates with different args
    ''' types, so a handler for one cannot be attached to the other.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")>  _
    Public Delegate Sub mdfeRecepcaoLoteCompletedEventHandler(ByVal sender As Object, ByVal e As mdfeRecepcaoLoteCompletedEventArgs)
    
End Namespace

Namespace wsMDFeRecepcaoEvento
    
    ''' <summary>
    ''' Handlers here receive the args type of mdfeRecepcaoEvento from this namespace.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")>  _
    Public Delegate Sub mdfeRecepcaoEventoCompletedEventHandler(ByVal sender As Object, ByVal e As mdfeRecepcaoEventoCompletedEventArgs)
    
End Namespace

Namespace wsMDFeRetRecepcao
    
    ''' <summary>
    ''' A delegate separate from the lot-reception one, so a handler for mdfeRetRecepcao is typed to
    ''' its own args.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")>  _
    Public Delegate Sub mdfeRetRecepcaoCompletedEventHandler(ByVal sender As Object, ByVal e As mdfeRetRecepcaoCompletedEventArgs)
    
End Namespace

Namespace wsMDFeStatusServico
    
    ''' <summary>
    ''' Status-service completion; as with the other delegates, sender is an untyped Object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")>  _
    Public Delegate Sub mdfeStatusServicoMDFCompletedEventHandler(ByVal sender As Object, ByVal e As mdfeStatusServicoMDFCompletedEventArgs)
    
End Namespace

Namespace br.gov.rs.sefaz.mdfeHRecepcao
    
    ''' <summary>
    ''' This has the same simple name as the wsMDFeRecepcao delegate, but it is a distinct type
    ''' because its namespace differs, so the qualified name decides which one a handler matches.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")>  _
    Public Delegate Sub mdfeRecepcaoLoteCompletedEventHandler(ByVal sender As Object, ByVal e As mdfeRecepcaoLoteCompletedEventArgs)
    
End Namespace

Namespace br.gov.rs.sefaz.mdfeHRetRecepcao
    
    ''' <summary>
    ''' A distinct type from the wsMDFeRetRecepcao delegate of the same name, and not
    ''' interchangeable with it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")>  _
    Public Delegate Sub mdfeRetRecepcaoCompletedEventHandler(ByVal sender As Object, ByVal e As mdfeRetRecepcaoCompletedEventArgs)
    
End Namespace

Namespace br.gov.rs.sefaz.mdfeHRecepcaoEvento
    
    ''' <summary>
    ''' A distinct type from the wsMDFeRecepcaoEvento delegate of the same name; a handler written
    ''' for one cannot be attached to the other.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")>  _
    Public Delegate Sub mdfeRecepcaoEventoCompletedEventHandler(ByVal sender As Object, ByVal e As mdfeRecepcaoEventoCompletedEventArgs)
    
End Namespace
