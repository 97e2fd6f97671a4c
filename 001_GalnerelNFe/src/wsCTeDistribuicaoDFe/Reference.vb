Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsCTeDistribuicaoDFe
    
    ''' <summary>
    ''' Handlers receive e as this namespace's cteDistDFeInteresseCompletedEventArgs, while sender
    ''' is an untyped Object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
    Public Delegate Sub cteDistDFeInteresseCompletedEventHandler(ByVal sender As Object, ByVal e As cteDistDFeInteresseCompletedEventArgs)
    
    ''' <summary>
    ''' SOAP 1.2 client proxy for the CTe distribution call; the binding name and namespace must
    ''' match the service description, or the service will not recognise the request elements.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="CTeDistribuicaoDFeSoap12", [Namespace]:="http://www.portalfiscal.inf.br/cte/wsdl/CTeDistribuicaoDFe")>  _
    Public Class CTeDistribuicaoDFe
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Every instance starts with the same SOAP version and endpoint, so all proxies hit one
        ''' URL until Url is reassigned on a given instance.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' Set after MyBase.New so it overrides the base default of SOAP 1.1, whose envelope
            ' the Soap12 binding would not accept.
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            ' The endpoint is read from application settings, so switching environments means
            ' editing that setting or assigning Url after construction.
            Me.Url = Global.Galnerel.NFe.My.MySettings.Default.Galnerel_NFe_wsCTeDistribuicaoDFe_CTeDistribuicaoDFe
        End Sub
        
        ''' <summary>
        ''' The action URI and the Wrapped/Literal style fix how the request wrapper element is
        ''' named; the XmlNode argument goes inside it unchanged.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/cte/wsdl/CTeDistribuicaoDFe/cteDistDFeInteresse", RequestNamespace:="http://www.portalfiscal.inf.br/cte/wsdl/CTeDistribuicaoDFe", ResponseNamespace:="http://www.portalfiscal.inf.br/cte/wsdl/CTeDistribuicaoDFe", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function cteDistDFeInteresse(ByVal cteDadosMsg As System.Xml.XmlNode) As System.Xml.XmlNode
            ' Invoke serializes the argument, blocks for the HTTP round trip and returns the
            ' response values in order; a SOAP fault is thrown here as an exception.
            Dim results() As Object = Me.Invoke("cteDistDFeInteresse", New Object() {cteDadosMsg})
            ' The one return value is at index 0.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
    End Class
    
    ''' <summary>
    ''' Delivers the outcome of an asynchronous cteDistDFeInteresse call to its completion handler.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class cteDistDFeInteresseCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly can create these.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws if the call failed or was cancelled, so a returned value always comes
                ' from a successful call.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
End Namespace
