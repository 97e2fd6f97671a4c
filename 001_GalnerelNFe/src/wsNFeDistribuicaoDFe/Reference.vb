Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsNFeDistribuicaoDFe
    
    ''' <summary>
    ''' This has the same shape as cteDistDFeInteresseCompletedEventHandler but is a different type,
    ''' so handlers are not shared between the two.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929")>  _
    Public Delegate Sub nfeDistDFeInteresseCompletedEventHandler(ByVal sender As Object, ByVal e As nfeDistDFeInteresseCompletedEventArgs)
    
    ''' <summary>
    ''' SOAP 1.2 client proxy for the NFe distribution call; each call blocks the caller until the
    ''' HTTP response arrives.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NFeDistribuicaoDFeSoap12", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeDistribuicaoDFe")>  _
    Public Class NFeDistribuicaoDFe
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each instance gets the same SOAP version and settings-based endpoint, and any later
        ''' change to Url affects only that instance.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' Overrides the base default of SOAP 1.1; the Soap12 binding expects 1.2 envelopes.
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            ' The endpoint comes from application settings, so a different server needs that
            ' setting changed or Url assigned after construction.
            Me.Url = Global.Galnerel.NFe.My.MySettings.Default.Galnerel_NFe_wsNFeDistribuicaoDFe_NFeDistribuicaoDFe
        End Sub
        
        ''' <summary>
        ''' The action URI and the Wrapped/Literal style decide the request wrapper element;
        ''' nfeDadosMsg is placed inside it as given.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NFeDistribuicaoDFe/nfeDistDFeInteresse", RequestNamespace:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeDistribuicaoDFe", ResponseNamespace:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeDistribuicaoDFe", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function nfeDistDFeInteresse(ByVal nfeDadosMsg As System.Xml.XmlNode) As System.Xml.XmlNode
            ' Invoke serializes the node, sends it and returns the response values in order; a
            ' SOAP fault from the service is thrown here.
            Dim results() As Object = Me.Invoke("nfeDistDFeInteresse", New Object() {nfeDadosMsg})
            ' The method's single return value is at index 0.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
    End Class
    
    ''' <summary>
    ''' Passes the outcome of an asynchronous nfeDistDFeInteresse call to its completion handler.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nfeDistDFeInteresseCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Response values; only index 0 is used.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly creates these; the base class stores exception,
        ''' cancelled and userState.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws if the call failed or was cancelled, so callers reach the cast only after
                ' success.
                Me.RaiseExceptionIfNecessary
                ' This is a runtime cast, and it fails with InvalidCastException if index 0 does
                ' not hold an XmlNode.
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
End Namespace
