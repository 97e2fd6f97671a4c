' Requests from a remote SOAP 1.2 service the XML reply for a given XML query node, either
' blocking in mdfeRetRecepcao or non-blocking in mdfeRetRecepcaoAsync, whose completion fires
' mdfeRetRecepcaoCompleted with mdfeRetRecepcaoCompletedEventArgs. The mdfeCabecMsg kept in
' mdfeCabecMsgValue is sent as a SOAP header on each request, and a returned header is read back
' into it. The constructor takes the endpoint from application settings. The shadowed Url and
' UseDefaultCredentials setters maintain a shared flag so that default credentials enabled
' automatically for a localhost endpoint are turned off when the address moves to a non-local one.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace br.gov.rs.sefaz.mdfeHRetRecepcao
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="MDFeRetRecepcaoSoap12", [Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRetRecepcao")>  _
    Public Class MDFeRetRecepcao
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Named by the SoapHeaderAttribute on mdfeRetRecepcao through its property, so the header
        ''' goes out on sync and async calls and a returned header lands here.
        ''' </summary>
        Private mdfeCabecMsgValueField As mdfeCabecMsg
        
        Private mdfeRetRecepcaoOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once a caller has set credentials, or when the starting endpoint is not local; only
        ''' then does the Url setter stop adjusting credentials.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            ' The base address starts unset, and IsLocalFileSystemWebService returns False for
            ' that, so this first assignment leaves credentials as they are.
            Me.Url = My.MySettings.Default.Galnerel_NFe_br_gov_rs_sefaz_mdfeHRetRecepcao_MDFeRetRecepcao
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' The shadowed setter marks the choice explicit, so the flag is reset right after;
                ' this keeps the automatic credentials revocable on a later Url change.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A non-local starting endpoint counts as an explicit choice, so later address
                ' changes never alter credentials.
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
                ' Example: with the constructor's automatic setting in place, moving from
                ' localhost port 8080 to a remote host clears default credentials, while moving to
                ' localhost port 9090 keeps them.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Written to the base property so the flag is not marked explicit by this
                    ' automatic change.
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
                ' Marks the setting as the caller's own, so Url changes leave it alone.
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event mdfeRetRecepcaoCompleted As mdfeRetRecepcaoCompletedEventHandler
        
        ''' <summary>
        ''' The node is sent as the entire body element, in bare literal style, together with the
        ''' header; a fault returned by the server surfaces as an exception from Invoke.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("mdfeCabecMsgValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.InOut),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRetRecepcao/mdfeRetRecepcao", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function mdfeRetRecepcao(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRetRecepcao")> ByVal mdfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRetRecepcao")> System.Xml.XmlNode
            Dim results() As Object = Me.Invoke("mdfeRetRecepcao", New Object() {mdfeDadosMsg})
            ' The single reply part, the body node, is at index 0 of the array Invoke returns.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub mdfeRetRecepcaoAsync(ByVal mdfeDadosMsg As System.Xml.XmlNode)
            Me.mdfeRetRecepcaoAsync(mdfeDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub mdfeRetRecepcaoAsync(ByVal mdfeDadosMsg As System.Xml.XmlNode, ByVal userState As Object)
            ' The delegate is created on the first async call and reused for all later ones.
            If (Me.mdfeRetRecepcaoOperationCompleted Is Nothing) Then
                Me.mdfeRetRecepcaoOperationCompleted = AddressOf Me.OnmdfeRetRecepcaoOperationCompleted
            End If
            Me.InvokeAsync("mdfeRetRecepcao", New Object() {mdfeDadosMsg}, Me.mdfeRetRecepcaoOperationCompleted, userState)
        End Sub
        
        Private Sub OnmdfeRetRecepcaoOperationCompleted(ByVal arg As Object)
            If (Not (Me.mdfeRetRecepcaoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base completion data in the typed args; the user state is the object
                ' passed to mdfeRetRecepcaoAsync, or Nothing from the one-argument overload.
                RaiseEvent mdfeRetRecepcaoCompleted(Me, New mdfeRetRecepcaoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Only a pending call started with the same userState object is cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Matches only the host name localhost, in any letter case, on port 1024 or above; a
            ' malformed address makes the Uri constructor above throw UriFormatException.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Header class specific to this service's XML namespace; the same-named header classes of the
    ''' other services serialize into their own namespaces and can't be used here.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.17929"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRetRecepcao"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRetRecepcao", IsNullable:=false)>  _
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
        
        ''' <summary>
        ''' Holds any attributes on the header element that have no matching property, so they
        ''' round-trip from reply to request.
        ''' </summary>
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
    Public Class mdfeRetRecepcaoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws a TargetInvocationException wrapping Error, or an
                ' InvalidOperationException if the call was cancelled, before reading the reply
                ' node at index 0.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
    
End Namespace
