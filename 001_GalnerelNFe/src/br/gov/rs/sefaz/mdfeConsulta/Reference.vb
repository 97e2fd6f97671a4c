' Calls a remote SOAP 1.2 operation that takes an XML node as the request body and returns an XML
' node, blocking through mdfeConsultaMDF or in the background through mdfeConsultaMDFAsync, whose
' reply arrives through the mdfeConsultaMDFCompleted event. Both paths send the mdfeCabecMsg held
' in mdfeCabecMsgValue as a SOAP header, and a header in the reply is read back into that same
' property, so it should be filled in before a call. The constructor takes the endpoint from
' application settings. The shadowed Url and UseDefaultCredentials properties share one flag that
' decides whether default credentials switched on for a localhost endpoint are dropped when the
' address changes.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsMDFeConsulta
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="MDFeConsultaSoap12", [Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeConsulta")>  _
    Public Class MDFeConsulta
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Header sent with the call in both directions; the SoapHeaderAttribute on mdfeConsultaMDF
        ''' finds it through the property name mdfeCabecMsgValue, so renaming that property without
        ''' changing the attribute string loses the header.
        ''' </summary>
        Private mdfeCabecMsgValueField As mdfeCabecMsg
        
        Private mdfeConsultaMDFOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while the constructor itself switched default credentials on for a localhost
        ''' endpoint; any caller assignment to UseDefaultCredentials sets it True, after which the
        ''' Url setter leaves credentials alone.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            Me.Url = My.MySettings.Default.Galnerel_NFe_br_gov_rs_sefaz_mdfe1_MDFeConsulta
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' The shadowed setter has just marked the choice as explicit, so the flag is reset
                ' on the next line; left True, these credentials would be kept after a later move
                ' to a remote address.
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
                ' Default credentials are dropped only when all three hold: the current address is
                ' local, the constructor rather than a caller enabled them, and the new address is
                ' not local. Example: going from localhost port 8080 to a remote host turns them
                ' off, while going from localhost 8080 to localhost 9000 keeps them.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so the flag stays False; the shadowed
                    ' setter would record this as a caller's choice.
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
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event mdfeConsultaMDFCompleted As mdfeConsultaMDFCompletedEventHandler
        
        ''' <summary>
        ''' Sends mdfeDadosMsg as the whole body element, in bare literal style, together with the
        ''' header, and returns the reply's body element; a SOAP fault or transport failure comes
        ''' out of Invoke as an exception, not as a return value.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("mdfeCabecMsgValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.InOut),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeConsulta/mdfeConsultaMDF", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function mdfeConsultaMDF(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeConsulta")> ByVal mdfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeConsulta")> System.Xml.XmlNode
            Dim results() As Object = Me.Invoke("mdfeConsultaMDF", New Object() {mdfeDadosMsg})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub mdfeConsultaMDFAsync(ByVal mdfeDadosMsg As System.Xml.XmlNode)
            Me.mdfeConsultaMDFAsync(mdfeDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub mdfeConsultaMDFAsync(ByVal mdfeDadosMsg As System.Xml.XmlNode, ByVal userState As Object)
            If (Me.mdfeConsultaMDFOperationCompleted Is Nothing) Then
                Me.mdfeConsultaMDFOperationCompleted = AddressOf Me.OnmdfeConsultaMDFOperationCompleted
            End If
            Me.InvokeAsync("mdfeConsultaMDF", New Object() {mdfeDadosMsg}, Me.mdfeConsultaMDFOperationCompleted, userState)
        End Sub
        
        Private Sub OnmdfeConsultaMDFOperationCompleted(ByVal arg As Object)
            ' mdfeConsultaMDFCompletedEvent is the event's backing field; with no subscriber, the
            ' reply, error or cancellation is dropped without notice.
            If (Not (Me.mdfeConsultaMDFCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent mdfeConsultaMDFCompleted(Me, New mdfeConsultaMDFCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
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
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' SOAP header for this service; cUF and versaoDados are written as child elements in the
    ''' operation's XML namespace, so the same-named header classes of the other services can't
    ''' stand in for it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.17929"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeConsulta"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeConsulta", IsNullable:=false)>  _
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
    Public Class mdfeConsultaMDFCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' When the call failed or was cancelled, this throws instead of returning: a
                ' TargetInvocationException wrapping Error, or an InvalidOperationException.
                ' Handlers should check Error and Cancelled before reading Result.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
    
End Namespace
