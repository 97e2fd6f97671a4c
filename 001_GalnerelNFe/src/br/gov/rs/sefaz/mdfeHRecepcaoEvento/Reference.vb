' Sends an XML event message to a remote SOAP 1.2 service and returns the XML reply, through the
' blocking mdfeRecepcaoEvento or through mdfeRecepcaoEventoAsync, which reports back by raising
' mdfeRecepcaoEventoCompleted. Each request carries the mdfeCabecMsg object from mdfeCabecMsgValue
' as a SOAP header, and a header in the reply is written back into that property, so callers set
' it before calling. The constructor reads the endpoint from application settings and may switch
' on default credentials for a localhost address. A flag shared by the shadowed Url and
' UseDefaultCredentials properties decides whether that automatic choice is undone when the
' address changes.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace br.gov.rs.sefaz.mdfeHRecepcaoEvento
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="MDFeRecepcaoEventoSoap12", [Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRecepcaoEvento")>  _
    Public Class MDFeRecepcaoEvento
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Both the outgoing and the returned header are held here; the method's
        ''' SoapHeaderAttribute finds it by the name mdfeCabecMsgValue.
        ''' </summary>
        Private mdfeCabecMsgValueField As mdfeCabecMsg
        
        Private mdfeRecepcaoEventoOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Records whether a caller decided the credential setting; False means it was set
        ''' automatically for a localhost endpoint and may be reverted by the Url setter.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' Set before the address and before any call, so sync and async requests both use SOAP
            ' 1.2 envelopes.
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            Me.Url = My.MySettings.Default.Galnerel_NFe_br_gov_rs_sefaz_mdfeHRecepcaoEvento_MDFeRecepcaoEvento
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Passing through the shadowed property marks the choice as explicit, which the
                ' next line reverses; swapping these two lines would keep default credentials for
                ' any later remote address.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Property mdfeCabecMsgValue() As mdfeCabecMsg
            Get
                Return Me.mdfeCabecMsgValueField
            End Get
            Set
                Me.mdfeCabecMsgValueField = value
            End Set
        End Property
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' The credential change needs all three conditions; for example, moving from
                ' localhost on port 5000 to a remote host clears default credentials, but not if a
                ' caller had set UseDefaultCredentials.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' After this, the Url setter keeps the caller's setting for any address.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event mdfeRecepcaoEventoCompleted As mdfeRecepcaoEventoCompletedEventHandler
        
        ''' <summary>
        ''' Sends mdfeDadosMsg unchanged as the body element, with the header, and returns the
        ''' reply's body element; a SOAP fault raises an exception from Invoke.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("mdfeCabecMsgValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.InOut),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRecepcaoEvento/mdfeRecepcaoEvento", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function mdfeRecepcaoEvento(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRecepcaoEvento")> ByVal mdfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRecepcaoEvento")> System.Xml.XmlNode
            Dim results() As Object = Me.Invoke("mdfeRecepcaoEvento", New Object() {mdfeDadosMsg})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub mdfeRecepcaoEventoAsync(ByVal mdfeDadosMsg As System.Xml.XmlNode)
            ' Starts the call with Nothing as the user state, so the event args carry no state to
            ' tell this call apart.
            Me.mdfeRecepcaoEventoAsync(mdfeDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub mdfeRecepcaoEventoAsync(ByVal mdfeDadosMsg As System.Xml.XmlNode, ByVal userState As Object)
            If (Me.mdfeRecepcaoEventoOperationCompleted Is Nothing) Then
                Me.mdfeRecepcaoEventoOperationCompleted = AddressOf Me.OnmdfeRecepcaoEventoOperationCompleted
            End If
            ' The callback field is passed on every call; the base class posts the outcome to
            ' OnmdfeRecepcaoEventoOperationCompleted.
            Me.InvokeAsync("mdfeRecepcaoEvento", New Object() {mdfeDadosMsg}, Me.mdfeRecepcaoEventoOperationCompleted, userState)
        End Sub
        
        Private Sub OnmdfeRecepcaoEventoOperationCompleted(ByVal arg As Object)
            ' Without a handler on mdfeRecepcaoEventoCompleted, the outcome, including any error,
            ' is silently dropped.
            If (Not (Me.mdfeRecepcaoEventoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Carries over the results array, error, cancel flag and user state; Result later
                ' reads element 0 of that array.
                RaiseEvent mdfeRecepcaoEventoCompleted(Me, New mdfeRecepcaoEventoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending async call that was started with this same userState object.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A missing address or the empty string instance counts as not local, which keeps the
            ' constructor's first Url assignment from changing credentials.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Example: localhost port 8080 gives True; localhost port 80 gives False because the
            ' port is below 1024; any host other than the name localhost gives False.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' SOAP header bound to this service's XML namespace; cUF and versaoDados are serialized as
    ''' child elements, and extra attributes go through AnyAttr.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.17929"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRecepcaoEvento"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRecepcaoEvento", IsNullable:=false)>  _
    Public Class mdfeCabecMsg
        Inherits System.Web.Services.Protocols.SoapHeader
        
        Private cUFField As String
        
        Private versaoDadosField As String
        
        Private anyAttrField() As System.Xml.XmlAttribute
        
        Public Property cUF() As String
            Get
                Return Me.cUFField
            End Get
            Set
                Me.cUFField = value
            End Set
        End Property
        
        Public Property versaoDados() As String
            Get
                Return Me.versaoDadosField
            End Get
            Set
                Me.versaoDadosField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set
                Me.anyAttrField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class mdfeRecepcaoEventoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws, instead of returning, when the call failed (TargetInvocationException
                ' around Error) or was cancelled (InvalidOperationException), so handlers should
                ' check Error and Cancelled first.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
    
End Namespace
