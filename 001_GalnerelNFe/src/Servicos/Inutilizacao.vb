' Builds an inutNFe request, signs it, sends it to the NFeInutilizacao4 web service and
' deserializes the reply into RetornoInutilizacaoNFe. A constructor fixes the environment and
' usually the certificate. Each call then runs VerificaCertificado, wraps infInut in
' InutilizacaoNFe with versao 4.00, serializes it into an XmlDocument, and signs it with
' Assinatura. It resolves the server address through Servidores from cUF and the environment, and
' posts with the certificate attached. The second overload also saves the signed request and the
' raw reply to disk.
Imports System.IO
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Net
Imports Galnerel.NFe.Core

Namespace Servicos

    Public Class Inutilizacao

        ''' <summary>
        ''' Used both to sign the request and as the HTTPS client certificate; when the first
        ''' constructor is used it stays Nothing and VerificaCertificado rejects every send until it
        ''' is set.
        ''' </summary>
        Private _Certificado As X509Certificate2

        ''' <summary>
        ''' Passed to Servidores.RetornarEnderecoServidor, so it decides which server address each
        ''' request goes to.
        ''' </summary>
        Private _TipoAmbiente As TipoAmbiente

        Public Sub New(ByVal tipoAmbiente As TipoAmbiente)
            _TipoAmbiente = tipoAmbiente
        End Sub

        Public Sub New(ByVal tipoAmbiente As TipoAmbiente, ByVal certificado As X509Certificate2)
            _TipoAmbiente = tipoAmbiente
            _Certificado = certificado
        End Sub

        Public Sub New(ByVal tipoAmbiente As TipoAmbiente, ByVal caminhoCertificado As String, ByVal senha As String)
            _TipoAmbiente = tipoAmbiente
            ' MachineKeySet places the loaded private key in the machine key store rather than the
            ' current user's store; a wrong path or password makes this constructor throw.
            _Certificado = New X509Certificate2(caminhoCertificado, senha, X509KeyStorageFlags.MachineKeySet)
        End Sub

        ''' <summary>
        ''' Runs first in both overloads, before any file is touched or anything is sent. A missing
        ''' certificate gives ArgumentException, one without a private key gives
        ''' CertificadoInvalidoException, and one outside its NotBefore to NotAfter window, compared
        ''' with local time, gives CertificadoExpiradoException.
        ''' </summary>
        Private Sub VerificaCertificado()
            If _Certificado Is Nothing Then
                Throw New ArgumentException("O certificado não está disponível. Chame a função Certificado antes de executar este método")
            Else
                If Not _Certificado.HasPrivateKey Then
                    Throw New Core.CertificadoInvalidoException()
                End If

                If _Certificado.NotAfter < DateTime.Now Or _Certificado.NotBefore > DateTime.Now Then
                    Throw New Core.CertificadoExpiradoException()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Sends the request with versao 4.00 and writes nothing to disk. It always resolves the
        ''' NF-e server address, passing False where the other overload passes emitirNFCe.
        ''' </summary>
        Public Function InutilizarNotaVersao20(ByVal informacoesNota As NFe.Inutilizacao.InformacoesInutilizacaoNFe) As NFe.Inutilizacao.RetornoInutilizacaoNFe
            VerificaCertificado()

            Dim inutilizacaoNota = New NFe.Inutilizacao.InutilizacaoNFe With {.infInut = informacoesNota, .versao = "4.00"}

            Dim memoryStream = New MemoryStream()
            Dim serializador = New XmlSerializer(GetType(NFe.Inutilizacao.InutilizacaoNFe))
            Dim namespaces = New XmlSerializerNamespaces()
            ' Maps the empty prefix to the NF-e namespace, so the root is written with a default
            ' xmlns and no prefix, and the serializer adds no xsi or xsd declarations.
            namespaces.Add("", "http://www.portalfiscal.inf.br/nfe")
            serializador.Serialize(memoryStream, inutilizacaoNota, namespaces)
            ' Rewinds after serializing; without this, Load would start at the end of the stream
            ' and find no root element.
            memoryStream.Position = 0
            Dim xmlSerializado = New XmlDocument()
            xmlSerializado.Load(memoryStream)

            Dim assinatura = New Assinatura(_Certificado)
            Dim xmlDocumentoInutilizacao As XmlElement

            ' The first inutNFe element and the first infInut element are handed to AssinarNota,
            ' and the element it returns is what gets sent.
            xmlDocumentoInutilizacao = assinatura.AssinarNota(xmlSerializado.GetElementsByTagName("inutNFe").Item(0), xmlSerializado.GetElementsByTagName("infInut").Item(0))

            ' The fourth argument is left at its default, and the state code in informacoesNota
            ' together with the stored environment selects the address.
            Dim enderecoServidor As String = Servidores.RetornarEnderecoServidor(informacoesNota.cUF, _TipoAmbiente, Consulta.Inutilizacao, , False)

            Dim servicoInutilizacao = New br.gov.rs.sefazrs.nfe1.NFeInutilizacao4(enderecoServidor)
            ' Attaches the certificate so the HTTPS connection to the service presents it as the
            ' client certificate.
            servicoInutilizacao.ClientCertificates.Add(_Certificado)

            Dim xmlRetornoSefaz As XmlNode = servicoInutilizacao.nfeInutilizacaoNF(xmlDocumentoInutilizacao)

            Dim serializadorRetorno = New XmlSerializer(GetType(NFe.Inutilizacao.RetornoInutilizacaoNFe))
            ' XmlNodeReader feeds the returned node straight to the serializer without turning it
            ' back into text first.
            Return DirectCast(serializadorRetorno.Deserialize(New XmlNodeReader(xmlRetornoSefaz)), NFe.Inutilizacao.RetornoInutilizacaoNFe)
        End Function

        ''' <summary>
        ''' Same flow as the first overload, with persistence added. Files already at both paths are
        ''' deleted first. The signed request is saved before the service is called, and the reply
        ''' is saved only after it has been deserialized. A failure in between therefore leaves a
        ''' request file with no receipt file.
        ''' </summary>
        Public Function InutilizarNotaVersao20(ByVal uf As SiglaUf, ByVal informacoesNota As NFe.Inutilizacao.InformacoesInutilizacaoNFe _
                , ByVal caminhoSalvarSolicitacao As String, ByVal caminhoSalvarRecibo As String _
                , ByVal emitirNFCe As Boolean) As NFe.Inutilizacao.RetornoInutilizacaoNFe

            VerificaCertificado()

            ' Deletion happens after the certificate check, so an invalid certificate leaves
            ' earlier files in place.
            If File.Exists(caminhoSalvarSolicitacao) Then
                File.Delete(caminhoSalvarSolicitacao)
            End If

            If File.Exists(caminhoSalvarRecibo) Then
                File.Delete(caminhoSalvarRecibo)
            End If

            Dim inutilizacaoNota = New NFe.Inutilizacao.InutilizacaoNFe With {.infInut = informacoesNota, .versao = "4.00"}

            Dim memoryStream = New MemoryStream()
            Dim serializador = New XmlSerializer(GetType(NFe.Inutilizacao.InutilizacaoNFe))
            Dim namespaces = New XmlSerializerNamespaces()
            namespaces.Add("", "http://www.portalfiscal.inf.br/nfe")
            serializador.Serialize(memoryStream, inutilizacaoNota, namespaces)
            memoryStream.Position = 0
            Dim xmlSerializado = New XmlDocument()
            xmlSerializado.Load(memoryStream)

            Dim assinatura = New Assinatura(_Certificado)
            Dim xmlDocumentoInutilizacao As XmlElement

            xmlDocumentoInutilizacao = assinatura.AssinarNota(xmlSerializado.GetElementsByTagName("inutNFe").Item(0), xmlSerializado.GetElementsByTagName("infInut").Item(0))

            Dim xmlSolicitacao As New XmlDocument()
            ' An empty standalone argument leaves that attribute out, so the file starts with
            ' version and encoding only.
            xmlSolicitacao.AppendChild(xmlSolicitacao.CreateXmlDeclaration("1.0", "UTF-8", ""))
            ' ImportNode with deep set to True copies the signed element and all its children into
            ' this new document, because a node cannot be appended to a document that does not own
            ' it.
            xmlSolicitacao.AppendChild(xmlSolicitacao.ImportNode(xmlDocumentoInutilizacao, True))
            xmlSolicitacao.Save(caminhoSalvarSolicitacao)

            ' Unlike the first overload, emitirNFCe is forwarded here and can change the address
            ' returned.
            Dim enderecoServidor As String = Servidores.RetornarEnderecoServidor(informacoesNota.cUF, _TipoAmbiente, Consulta.Inutilizacao, , emitirNFCe)

            Dim servicoInutilizacao = New br.gov.rs.sefazrs.nfe1.NFeInutilizacao4(enderecoServidor)
            servicoInutilizacao.ClientCertificates.Add(_Certificado)

            Dim xmlRetornoSefaz As XmlNode = servicoInutilizacao.nfeInutilizacaoNF(xmlDocumentoInutilizacao)

            Dim serializadorRetorno = New XmlSerializer(GetType(NFe.Inutilizacao.RetornoInutilizacaoNFe))
            Dim retornoSefaz = DirectCast(serializadorRetorno.Deserialize(New XmlNodeReader(xmlRetornoSefaz)), NFe.Inutilizacao.RetornoInutilizacaoNFe)

            Dim xml = New XmlDocument()
            xml.AppendChild(xml.CreateXmlDeclaration("1.0", "UTF-8", ""))
            xml.AppendChild(xml.ImportNode(xmlRetornoSefaz, True))
            ' The receipt file holds the reply node as the service returned it, not a
            ' reserialization of retornoSefaz.
            xml.Save(caminhoSalvarRecibo)

            Return retornoSefaz
        End Function

    End Class

End Namespace
