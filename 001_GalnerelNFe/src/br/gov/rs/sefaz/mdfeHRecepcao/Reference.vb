' Submits an XML batch to a remote SOAP 1.2 service and returns its XML reply, either
' synchronously through mdfeRecepcaoLote or asynchronously through mdfeRecepcaoLoteAsync, whose
' outcome is delivered by the mdfeRecepcaoLoteCompleted event as
' mdfeRecepcaoLoteCompletedEventArgs. The mdfeCabecMsg in mdfeCabecMsgValue travels out as a SOAP
' header with each request, and a header in the reply is stored back into it. The endpoint address
' comes from application settings. Setting Url or UseDefaultCredentials updates a shared flag that
' controls whether automatically enabled default credentials survive a change of address.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace br.gov.rs.sefaz.mdfeHRecepcao
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="MDFeRecepcaoSoap12", [Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRecepcao")>  _
    Public Class MDFeRecepcao
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Private mdfeCabecMsgValueField As mdfeCabecMsg
        
        ''' <summary>
        ''' Created lazily by the first mdfeRecepcaoLoteAsync call and reused, so repeated async
        ''' calls share one delegate.
        ''' </summary>
        Private mdfeRecepcaoLoteOperationCompleted As System.Threading.SendOrPostCallback
        
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            ' Assigned through the shadowed setter while the base address is still unset;
            ' IsLocalFileSystemWebService returns False for that, so no credential change happens
            ' here.
            Me.Url = My.MySettings.Default.Galnerel_NFe_br_gov_rs_sefaz_mdfeRecepcaoH_MDFeRecepcao
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This assignment goes through the shadowed property and sets the flag to True,
                ' which is why the flag is set back to False right after; the order matters.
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
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Uses the base property so useDefaultCredentialsSetExplicitly is not flipped
                    ' by this automatic change.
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
                ' Once a caller sets credentials, later Url assignments keep that setting whatever
                ' the address.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event mdfeRecepcaoLoteCompleted As mdfeRecepcaoLoteCompletedEventHandler
        
        ''' <summary>
        ''' The request node becomes the body element as it is, since the parameter style is bare,
        ''' and the header named by the SoapHeaderAttribute goes both ways; faults from the server
        ''' are raised as exceptions by Invoke.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("mdfeCabecMsgValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.InOut),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRecepcao/mdfeRecepcaoLote", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function mdfeRecepcaoLote(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRecepcao")> ByVal mdfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRecepcao")> System.Xml.XmlNode
            Dim results() As Object = Me.Invoke("mdfeRecepcaoLote", New Object() {mdfeDadosMsg})
            ' The operation has a single reply part, the body node, at index 0 of the array Invoke
            ' returns.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub mdfeRecepcaoLoteAsync(ByVal mdfeDadosMsg As System.Xml.XmlNode)
            Me.mdfeRecepcaoLoteAsync(mdfeDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub mdfeRecepcaoLoteAsync(ByVal mdfeDadosMsg As System.Xml.XmlNode, ByVal userState As Object)
            If (Me.mdfeRecepcaoLoteOperationCompleted Is Nothing) Then
                Me.mdfeRecepcaoLoteOperationCompleted = AddressOf Me.OnmdfeRecepcaoLoteOperationCompleted
            End If
            ' Returns right away; the base class later calls OnmdfeRecepcaoLoteOperationCompleted
            ' with the outcome, and userState is passed through unchanged to the event args.
            Me.InvokeAsync("mdfeRecepcaoLote", New Object() {mdfeDadosMsg}, Me.mdfeRecepcaoLoteOperationCompleted, userState)
        End Sub
        
        Private Sub OnmdfeRecepcaoLoteOperationCompleted(ByVal arg As Object)
            ' Checks the event's backing field for subscribers; if there are none, the result is
            ' discarded.
            If (Not (Me.mdfeRecepcaoLoteCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent mdfeRecepcaoLoteCompleted(Me, New mdfeRecepcaoLoteCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed address makes the Uri constructor throw UriFormatException,
            ' which escapes from the Url setter or the constructor.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Header type for this service only; its XmlType and XmlRoot namespaces tie it to the
    ''' MDFeRecepcao binding, so it is a different type from the same-named header classes of the
    ''' other services.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.17929"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRecepcao"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRecepcao", IsNullable:=false)>  _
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
        ''' Keeps any attributes on the header element that no property matches when a reply is
        ''' read, and writes them back out when the header is sent.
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
    
    ''' <summary>
    ''' Carries the outcome of one async call; the constructor is Friend, so only the proxy builds
    ''' it, from the base completion arguments.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class mdfeRecepcaoLoteCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Raises a TargetInvocationException wrapping Error when the call failed, or an
                ' InvalidOperationException when it was cancelled; otherwise it returns the reply
                ' node from index 0.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
    
End Namespace
