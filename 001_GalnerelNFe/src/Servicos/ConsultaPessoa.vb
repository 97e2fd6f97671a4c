' Queries a state's taxpayer registry for a CNPJ or state registration (IE) and returns the result
' as a deserialized object. BuscarPessoa builds the ConsCad request text with GeraXmlEnvio and
' loads it into an XmlDocument. It then resolves the endpoint from the state and environment, and
' sends the request through one of two SOAP clients, each carrying the stored certificate. The
' reply node is deserialized into RetornoConsultaCadastro. Any failure is returned as a message
' instead of being thrown.
Imports System.Security.Cryptography.X509Certificates
Imports System.Net
Imports System.Net.Security
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization


Namespace Servicos
    Public Class ConsultaPessoa

        ''' <summary>
        ''' Stays Nothing when the single-argument constructor is used. BuscarPessoa adds it to the
        ''' client certificates as is.
        ''' </summary>
        Private _Certificado As X509Certificate2

        Private _TipoAmbiente As Core.TipoAmbiente

#Region "Construtores"

        Public Sub New(tipoAmbiente As Core.TipoAmbiente)
            Me._TipoAmbiente = tipoAmbiente
        End Sub

        Public Sub New(tipoAmbiente As Core.TipoAmbiente, certificado As X509Certificate2)
            Me._TipoAmbiente = tipoAmbiente
            Me._Certificado = certificado
        End Sub

        Public Sub New(tipoAmbiente As Core.TipoAmbiente, caminhoCertificado As String, senha As String)
            Me._TipoAmbiente = tipoAmbiente
            ' MachineKeySet keeps the private key in the machine key store rather than the current
            ' user's profile.
            Me._Certificado = New System.Security.Cryptography.X509Certificates.X509Certificate2(caminhoCertificado, senha, X509KeyStorageFlags.MachineKeySet)
        End Sub

#End Region

        Private Sub VerificaCertificado()
            If Me._Certificado Is Nothing Then
                Throw New ArgumentException("O certificado não está disponível. Chame a função Certificado antes de executar este método")
            End If

            If Not Me._Certificado.HasPrivateKey Then
                Throw New Core.CertificadoInvalidoException
            End If

            If Me._Certificado.NotAfter < DateTime.Now And Me._Certificado.NotBefore > DateTime.Now Then
                Throw New Core.CertificadoExpiradoException
            End If
        End Sub

        ''' <summary>
        ''' Any document type other than CNPJ is sent as IE. For example, Type CNPJ, Estado SP and
        ''' Doc "123" produce &lt;UF&gt;SP&lt;/UF&gt; followed by &lt;CNPJ&gt;123&lt;/CNPJ&gt;. Doc
        ''' is concatenated without escaping.
        ''' </summary>
        Private Function GeraXmlEnvio(ByVal Type As Galnerel.NFe.Core.TipoDocumento, ByVal Estado As Galnerel.NFe.Core.SiglaUf, ByVal Doc As String)


            Dim Document = ""

            Select Case Type
                Case Core.TipoDocumento.CNPJ
                    Document = "       <CNPJ>" & Doc & "</CNPJ>"
                Case Else
                    Document = "       <IE>" & Doc & "</IE>"
            End Select

            Return ("<?xml version=""1.0"" encoding=""utf-8""?>" & _
            "<ConsCad xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""2.00"">" & _
            "   <infCons>" & _
            "       <xServ>CONS-CAD</xServ>" & _
            "       <UF>" & Estado.ToString & "</UF>" & Document & _
            "   </infCons>" & _
            "</ConsCad>")

        End Function

        ''' <summary>
        ''' Item1 is Nothing on success and Item2 holds the parsed reply. After any exception, Item2
        ''' is Nothing and Item1 carries the error text.
        ''' </summary>
        Public Function BuscarPessoa(ByVal Type As Galnerel.NFe.Core.TipoDocumento, ByVal Estado As Galnerel.NFe.Core.SiglaUf, ByVal Doc As String) As Tuple(Of String, RetornoCadastro.RetornoConsultaCadastro)
            Try
                Dim ws As New EnvioConsultaCadastro.EnvioConsultaCadastro

                Dim document As New XmlDocument

                Dim xmlEnvio = GeraXmlEnvio(Type, Estado, Doc)

                ' Loading the text into an XmlDocument means a malformed request fails here, and
                ' the Catch block turns it into the returned message.
                document.Load(New StringReader(xmlEnvio))

                Dim endereco = Core.Servidores.RetornarEnderecoServidor(Estado, _TipoAmbiente, Core.Consulta.ConsultaCadastro, Core.TipoAmbienteDonwload.Producao, False)

                Dim nodeResult As Xml.XmlNode

                ' States in this list go to the version-2 client, which needs an explicit header.
                ' All other states use the version-4 client with no header.
                Dim listaEstadosNfeN2 = {Core.SiglaUf.AM, Core.SiglaUf.AN, Core.SiglaUf.EX, Core.SiglaUf.MG, Core.SiglaUf.PE}

                If listaEstadosNfeN2.Contains(Estado) Then
                    Dim ws2 As consultacadastro.CadConsultaCadastro2 = New consultacadastro.CadConsultaCadastro2(endereco)
                    ' The header's cUF is the numeric value of the SiglaUf enum member, converted
                    ' to text.
                    ws2.nfeCabecMsgValue = New consultacadastro.nfeCabecMsg With {.cUF = CInt(Estado).ToString, .versaoDados = "2.00"}
                    ws2.ClientCertificates.Add(_Certificado)
                    nodeResult = ws2.consultaCadastro2(document)
                Else
                    Dim ws4 = New consultaCadastro4.CadConsultaCadastro4(endereco)
                    ws4.ClientCertificates.Add(_Certificado)
                    ' This sets the protocol for the whole process, so it also affects every later
                    ' connection, not only this call.
                    System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
                    nodeResult = ws4.consultaCadastro(document)
                End If

                'Quando a Node tem mais de um elemento com o mesmo valor (Nome ou Namespace), overide nos valores de determinada propriedade.
                'Para contornar o problema, Utiliza-se a o método deserialize mais atrasado do que o normal.

                Dim serializer As XmlSerializer = New XmlSerializer(GetType(RetornoCadastro.RetornoConsultaCadastro))
                Dim retornoConsulta = serializer.Deserialize(New XmlNodeReader(nodeResult))


                Return New Tuple(Of String, RetornoCadastro.RetornoConsultaCadastro)(Nothing, retornoConsulta)

            Catch ex As Exception

                ' Only one inner level is appended, giving for example "outer message - inner
                ' message". Deeper inner exceptions are dropped.
                Dim MessageException = ex.Message

                If Not ex.InnerException Is Nothing Then
                    MessageException = MessageException & " - " & ex.InnerException.Message
                End If

                Return New Tuple(Of String, RetornoCadastro.RetornoConsultaCadastro)(MessageException, Nothing)
            End Try
        End Function

    End Class

End Namespace
