Option Strict Off
Option Explicit On

Namespace NFeRecepcaoEvento4
    
    ''' <summary>
    ''' SOAP client for event reception. The constructor assigns no Url, so the caller must set one
    ''' before calling.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NFeRecepcaoEvento4Soap12", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeRecepcaoEvento4")>  _
    Public Class NFeRecepcaoEvento4
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
            ' Without this, the proxy would send a SOAP 1.1 envelope instead of 1.2.
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
        End Sub
        
        ''' <summary>
        ''' Bare literal style puts the passed node inside nfeDadosMsg unchanged and reads the
        ''' nfeResultMsg element back as a node.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NFeRecepcaoEvento4/nfeRecepcaoEvento", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function nfeRecepcaoEventoNF(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeRecepcaoEvento4")> ByVal nfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute("nfeResultMsg", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeRecepcaoEvento4")> System.Xml.XmlNode
            ' results(0) is Nothing when the response body has no nfeResultMsg element, and the
            ' cast passes that through.
            Dim results() As Object = Me.Invoke("nfeRecepcaoEventoNF", New Object() {nfeDadosMsg})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
    End Class
End Namespace
